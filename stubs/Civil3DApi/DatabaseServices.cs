// Stand-in for the AutoCAD .NET API (the host is a CAD system, not rebuilt): an in-memory drawing
// of layers, model space 3D polylines, feature line styles and corridors, read from and saved to
// the stand-in's own text format, one record a line:
//   layer NAME | style NAME PLAN_LAYER | corridor NAME | baseline
//   featureline CODE STYLE X,Y,Z ... | polyline LAYER X,Y,Z ...
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead, ForWrite }

    public enum DwgVersion { Current }

    public class Database : IDisposable
    {
        readonly List<DBObject> objects = new List<DBObject>();
        internal readonly Dictionary<string, ObjectId> Styles = new Dictionary<string, ObjectId>();
        internal readonly CorridorCollection Corridors = new CorridorCollection();
        readonly LayerTable layers = new LayerTable();
        readonly BlockTableRecord modelSpace = new BlockTableRecord();

        internal Database()
        {
            LayerTableId = Add(layers);
            AddLayer("0");
            var blocks = new BlockTable();
            BlockTableId = Add(blocks);
            blocks.Records[BlockTableRecord.ModelSpace] = Add(modelSpace);
        }

        public ObjectId LayerTableId { get; }
        public ObjectId BlockTableId { get; }

        internal ObjectId Add(DBObject dbObject)
        {
            dbObject.ObjectId = new ObjectId(this, objects.Count);
            objects.Add(dbObject);
            return dbObject.ObjectId;
        }

        internal int Count => objects.Count;

        /// <summary>Erases the objects added from the given count on.</summary>
        internal void EraseFrom(int count)
        {
            foreach (DBObject dbObject in objects.Skip(count))
                dbObject.Erase();
        }

        internal DBObject GetObject(ObjectId id)
        {
            DBObject dbObject = objects[id.Index];
            if (dbObject.IsErased)
                throw new InvalidOperationException("eWasErased");
            return dbObject;
        }

        internal void AddLayer(string name)
        {
            if (!layers.Any(id => ((LayerTableRecord)GetObject(id)).Name == name))
                layers.Ids.Add(Add(new LayerTableRecord { Name = name }));
        }

        /// <summary>Appends a polyline to model space.</summary>
        internal ObjectId Append(Polyline3d polyline)
        {
            ObjectId id = Add(polyline);
            modelSpace.Ids.Add(id);
            return id;
        }

        /// <summary>A new drawing holding copies of the given polylines and their layers.</summary>
        public Database Wblock(ObjectIdCollection outObjIds, Point3d basePoint)
        {
            var drawing = new Database();
            foreach (ObjectId id in outObjIds)
            {
                var polyline = (Polyline3d)GetObject(id);
                drawing.AddLayer(polyline.Layer);
                drawing.Append(new Polyline3d(polyline.Points) { Layer = polyline.Layer });
            }
            return drawing;
        }

        public void SaveAs(string fileName, DwgVersion version)
        {
            File.WriteAllText(fileName, ToString());
        }

        public void Dispose()
        {
        }

        internal static Database Read(string fileName)
        {
            var drawing = new Database();
            Corridor corridor = null;
            foreach (string line in File.ReadAllLines(fileName))
            {
                string[] fields = line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                switch (fields.Length == 0 ? "" : fields[0])
                {
                    case "": break;
                    case "layer": drawing.AddLayer(fields[1]); break;
                    case "style": drawing.Styles[fields[1]] = drawing.Add(new FeatureLineStyle(fields[1], fields[2])); break;
                    case "corridor":
                        corridor = new Corridor { Name = fields[1] };
                        drawing.Corridors.Add(drawing.Add(corridor));
                        corridor.Baselines.Add(new Baseline());
                        break;
                    case "baseline": corridor.Baselines.Add(new Baseline()); break;
                    case "featureline":
                        corridor.Baselines.Last().FeatureLines.Add(new CorridorFeatureLine(drawing, fields[1], drawing.Styles[fields[2]], Points(fields.Skip(3))));
                        break;
                    case "polyline": drawing.Append(new Polyline3d(Points(fields.Skip(2))) { Layer = fields[1] }); break;
                    default: throw new FormatException("Unknown drawing record: " + line);
                }
            }
            return drawing;
        }

        static IEnumerable<Point3d> Points(IEnumerable<string> fields)
        {
            return fields.Select(field => field.Split(',').Select(value => double.Parse(value, CultureInfo.InvariantCulture)).ToArray())
                .Select(xyz => new Point3d(xyz[0], xyz[1], xyz[2]));
        }

        static string Text(IEnumerable<Point3d> points)
        {
            return string.Join(" ", points.Select(point => string.Format(CultureInfo.InvariantCulture, "{0:R},{1:R},{2:R}", point.X, point.Y, point.Z)));
        }

        /// <summary>The drawing in the stand-in's file format.</summary>
        public override string ToString()
        {
            var text = new StringBuilder();
            foreach (LayerTableRecord layer in layers.Select(GetObject).Skip(1))
                text.AppendLine("layer " + layer.Name);
            foreach (FeatureLineStyle style in Styles.Values.Select(GetObject))
                text.AppendLine("style " + style.Name + " " + style.GetFeatureLineDisplayStylePlan().Layer);
            foreach (Corridor corridor in Corridors.Select(GetObject))
            {
                text.AppendLine("corridor " + corridor.Name);
                foreach (Baseline baseline in corridor.Baselines)
                {
                    if (baseline != corridor.Baselines[0])
                        text.AppendLine("baseline");
                    foreach (CorridorFeatureLine line in baseline.FeatureLines)
                        text.AppendLine("featureline " + line.CodeName + " " + ((FeatureLineStyle)GetObject(line.StyleId)).Name + " " + Text(line.Points));
                }
            }
            foreach (Polyline3d polyline in modelSpace.Ids.Where(id => !objects[id.Index].IsErased).Select(GetObject))
                text.AppendLine("polyline " + polyline.Layer + " " + Text(polyline.Points));
            return text.ToString();
        }
    }

    public struct ObjectId
    {
        internal readonly Database Database;
        internal readonly int Index;

        internal ObjectId(Database database, int index)
        {
            Database = database;
            Index = index;
        }

        public DBObject GetObject(OpenMode mode)
        {
            return Database.GetObject(this);
        }

        public static bool operator ==(ObjectId a, ObjectId b) => a.Database == b.Database && a.Index == b.Index;
        public static bool operator !=(ObjectId a, ObjectId b) => !(a == b);
        public override bool Equals(object obj) => obj is ObjectId id && id == this;
        public override int GetHashCode() => Index;
    }

    public class ObjectIdCollection : IEnumerable<ObjectId>
    {
        readonly List<ObjectId> ids = new List<ObjectId>();

        public int Count => ids.Count;
        public ObjectId this[int index] => ids[index];

        public int Add(ObjectId value)
        {
            ids.Add(value);
            return ids.Count - 1;
        }

        public void Remove(ObjectId value)
        {
            ids.Remove(value);
        }

        public void Clear()
        {
            ids.Clear();
        }

        public bool Contains(ObjectId value)
        {
            return ids.Contains(value);
        }

        public IEnumerator<ObjectId> GetEnumerator() => ids.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TransactionManager
    {
        readonly Database database;

        internal TransactionManager(Database database)
        {
            this.database = database;
        }

        public Transaction StartTransaction()
        {
            return new Transaction(database);
        }
    }

    /// <summary>Disposed without Commit, erases the objects added to the drawing while it was open.</summary>
    public class Transaction : IDisposable
    {
        readonly Database database;
        readonly int firstAdded;
        bool committed;

        internal Transaction(Database database)
        {
            this.database = database;
            firstAdded = database.Count;
        }

        public DBObject GetObject(ObjectId id, OpenMode mode)
        {
            return id.GetObject(mode);
        }

        public void Commit()
        {
            committed = true;
        }

        public void Dispose()
        {
            if (!committed)
                database.EraseFrom(firstAdded);
        }
    }

    public abstract class DBObject
    {
        internal ObjectId ObjectId { get; set; }
        internal bool IsErased { get; private set; }

        public void UpgradeOpen()
        {
        }

        public void Erase()
        {
            IsErased = true;
        }
    }

    public abstract class Entity : DBObject
    {
        public string Layer { get; set; } = "0";

        public abstract void JoinEntity(Entity secondaryEntity);
    }

    public class Polyline3d : Entity
    {
        internal readonly List<Point3d> Points;

        internal Polyline3d(IEnumerable<Point3d> points)
        {
            Points = points.ToList();
        }

        /// <summary>Joins a polyline one of whose ends meets one of this one's ends.</summary>
        public override void JoinEntity(Entity secondaryEntity)
        {
            List<Point3d> joined = ((Polyline3d)secondaryEntity).Points.ToList();
            Point3d start = Points[0], end = Points[Points.Count - 1];
            if (joined[0].Equals(start) || joined[joined.Count - 1].Equals(end))
                joined.Reverse();
            if (joined[0].Equals(end))
                Points.AddRange(joined.Skip(1));
            else if (joined[joined.Count - 1].Equals(start))
                Points.InsertRange(0, joined.Take(joined.Count - 1));
            else
                throw new InvalidOperationException("eNotConnected");
        }
    }

    public class LayerTable : DBObject, IEnumerable<ObjectId>
    {
        internal readonly ObjectIdCollection Ids = new ObjectIdCollection();

        public IEnumerator<ObjectId> GetEnumerator() => Ids.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class LayerTableRecord : DBObject
    {
        public string Name { get; internal set; }
    }

    public class BlockTable : DBObject
    {
        internal readonly Dictionary<string, ObjectId> Records = new Dictionary<string, ObjectId>();

        public ObjectId this[string key] => Records[key];
    }

    public class BlockTableRecord : DBObject
    {
        public const string ModelSpace = "*Model_Space";
        internal readonly ObjectIdCollection Ids = new ObjectIdCollection();
    }
}
