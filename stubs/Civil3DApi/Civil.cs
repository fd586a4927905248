// Stand-in for the Civil 3D .NET API (the host is a CAD system, not rebuilt): corridors of the
// in-memory drawing, their baselines' feature lines, and feature line styles.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    public static class CivilApplication
    {
        public static CivilDocument ActiveDocument =>
            new CivilDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database);
    }

    public class CivilDocument
    {
        internal CivilDocument(Database database)
        {
            CorridorCollection = database.Corridors;
        }

        public CorridorCollection CorridorCollection { get; }
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public class CorridorCollection : ObjectIdCollection
    {
    }

    public class Corridor : DBObject
    {
        public string Name { get; internal set; }
        public BaselineCollection Baselines { get; } = new BaselineCollection();

        /// <summary>The distinct codes of the corridor's feature lines, in first-seen order.</summary>
        public FeatureLineCodeInfoCollection FeatureLineCodeInfos
        {
            get
            {
                var infos = new FeatureLineCodeInfoCollection();
                infos.AddRange(Baselines.SelectMany(baseline => baseline.FeatureLines).Select(line => line.CodeName).Distinct()
                    .Select(code => new FeatureLineCodeInfo(code)));
                return infos;
            }
        }
    }

    public class BaselineCollection : List<Baseline>
    {
    }

    public class FeatureLineCodeInfoCollection : List<FeatureLineCodeInfo>
    {
    }

    public class FeatureLineCodeInfo
    {
        internal FeatureLineCodeInfo(string codeName)
        {
            CodeName = codeName;
        }

        public string CodeName { get; }
    }

    public class Baseline
    {
        internal readonly List<CorridorFeatureLine> FeatureLines = new List<CorridorFeatureLine>();

        public BaselineFeatureLines MainBaselineFeatureLines => new BaselineFeatureLines(FeatureLines);
    }

    public class BaselineFeatureLines
    {
        /// <summary>Groups the feature lines by code, one collection a code.</summary>
        internal BaselineFeatureLines(IEnumerable<CorridorFeatureLine> lines)
        {
            foreach (IGrouping<string, CorridorFeatureLine> code in lines.GroupBy(line => line.CodeName))
            {
                var collection = new FeatureLineCollection(new FeatureLineCodeInfo(code.Key));
                collection.AddRange(code);
                FeatureLineCollectionMap.Add(collection);
            }
        }

        public FeatureLineCollectionMap FeatureLineCollectionMap { get; } = new FeatureLineCollectionMap();
    }

    public class FeatureLineCollectionMap : List<FeatureLineCollection>
    {
    }

    public class FeatureLineCollection : List<CorridorFeatureLine>
    {
        internal FeatureLineCollection(FeatureLineCodeInfo info)
        {
            FeatureLineCodeInfo = info;
        }

        public FeatureLineCodeInfo FeatureLineCodeInfo { get; }
    }

    public class CorridorFeatureLine
    {
        readonly Database database;
        internal readonly string CodeName;
        internal readonly List<Point3d> Points;

        internal CorridorFeatureLine(Database database, string codeName, ObjectId styleId, IEnumerable<Point3d> points)
        {
            this.database = database;
            CodeName = codeName;
            StyleId = styleId;
            Points = points.ToList();
        }

        public ObjectId StyleId { get; }

        /// <summary>Appends to model space a new 3D polyline through the feature line's points.</summary>
        public ObjectIdCollection ExportAsPolyline3dCollection()
        {
            var ids = new ObjectIdCollection();
            ids.Add(database.Append(new Polyline3d(Points)));
            return ids;
        }
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class FeatureLineStyle : DBObject
    {
        readonly string planLayer;

        internal FeatureLineStyle(string name, string planLayer)
        {
            Name = name;
            this.planLayer = planLayer;
        }

        public string Name { get; }

        public DisplayStyle GetFeatureLineDisplayStylePlan()
        {
            return new DisplayStyle { Layer = planLayer };
        }
    }

    public class DisplayStyle
    {
        public string Layer { get; internal set; }
    }
}
