// Stand-in for the AutoCAD .NET API (the host is a CAD system, not rebuilt): the documents of the
// host, one active at a time, each holding an in-memory drawing.
using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class DocumentCollection
    {
        public Document MdiActiveDocument { get; private set; }

        /// <summary>Opens a drawing file and makes it the active document.</summary>
        public Document Open(string fileName)
        {
            return MdiActiveDocument = new Document(Database.Read(fileName));
        }
    }

    public class Document
    {
        internal Document(Database database)
        {
            Database = database;
            TransactionManager = new TransactionManager(database);
        }

        public Database Database { get; }
        public TransactionManager TransactionManager { get; }

        public DocumentLock LockDocument()
        {
            return new DocumentLock();
        }
    }

    public sealed class DocumentLock : IDisposable
    {
        public void Dispose()
        {
        }
    }
}

namespace Autodesk.AutoCAD.Runtime
{
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName)
        {
            GlobalName = globalName;
        }

        public string GlobalName { get; }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>A plain window holding the palette's control.</summary>
    public class PaletteSet : System.Windows.Forms.Form
    {
        public PaletteSet(string name)
        {
            Text = name;
        }

        public void Add(string name, System.Windows.Forms.Control control)
        {
            ClientSize = control.Size;
            control.Dock = System.Windows.Forms.DockStyle.Fill;
            Controls.Add(control);
        }
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    public struct Point3d
    {
        public static readonly Point3d Origin = new Point3d(0, 0, 0);

        internal Point3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        internal double X { get; }
        internal double Y { get; }
        internal double Z { get; }
    }
}
