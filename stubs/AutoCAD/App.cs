// Stand-in for Autodesk.AutoCAD.ApplicationServices (application, documents, LISP symbols) of the AutoCAD host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class DocumentLock : IDisposable
    {
        /// <summary>
        /// Disposing releases nothing here, and LockDocument takes no lock, whereas AutoCAD keeps
        /// the document locked until the lock is disposed.
        /// </summary>
        public void Dispose() { }
    }

    public class Document : IDisposable
    {
        public Database Database { get; }
        public Editor Editor { get; }
        public string Name => Database.Filename;
        public Document(Database db) { Database = db; Editor = new Editor(this); }
        public Autodesk.AutoCAD.DatabaseServices.TransactionManager TransactionManager => Database.TransactionManager;
        public DocumentLock LockDocument() => new DocumentLock();
        /// <summary>
        /// The activate, wrap-up and echo flags are ignored here, while AutoCAD acts on each of
        /// them.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) => AcadStandIn.AcadHost.Queue(command);
        public void SetLispSymbol(string name, object value) { Database.lisp[name.ToUpperInvariant()] = value; }
        public object GetLispSymbol(string name) => Database.lisp.TryGetValue(name.ToUpperInvariant(), out var v) ? v : null;
        public void Dispose() { }
    }

    public class DocumentCollection : IEnumerable
    {
        internal readonly List<Document> docs = new List<Document>();
        Document active;
        public Document MdiActiveDocument { get => active; set { active = value; if (value != null) HostApplicationServices.WorkingDatabase = value.Database; } }
        public int Count => docs.Count;
        internal Document Open(string fileName) { var d = new Document(Database.Open(fileName)); docs.Add(d); MdiActiveDocument = d; return d; }
        public IEnumerator GetEnumerator() => docs.GetEnumerator();
    }

    // The host's COM application object as plug-ins reach it through "dynamic".
    public class AcadApplicationObject
    {
        /// <summary>
        /// Both zoom calls only print a line here, while AutoCAD's COM application object changes
        /// the view of the active viewport.
        /// </summary>
        public void ZoomExtents() { Console.WriteLine("Zoom extents"); }
        public void ZoomPrevious() { Console.WriteLine("Zoom previous"); }
    }

    public static class Application
    {
        public static DocumentCollection DocumentManager => Core.Application.DocumentManager;
        public static object AcadApplication { get; } = new AcadApplicationObject();
        public static object GetSystemVariable(string name) => Core.Application.GetSystemVariable(name);
        public static DialogResult ShowModalDialog(Form form) => AcadStandIn.AcadHost.ShowDialog(form, true);
        public static void ShowModelessDialog(Form form) => AcadStandIn.AcadHost.ShowDialog(form, false);
    }

    namespace Core
    {
        public static class Application
        {
            public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
            static readonly Dictionary<string, object> vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
            { { "CVPORT", (short)2 }, { "CMDECHO", (short)1 }, { "FILEDIA", (short)1 }, { "OSMODE", (short)0 } };
            public static object GetSystemVariable(string name)
            {
                var db = DocumentManager.MdiActiveDocument?.Database;
                if (db != null && db.sysvars.TryGetValue(name, out var v)) return v;
                if (name.Equals("CLAYER", StringComparison.OrdinalIgnoreCase)) return "0";
                return vars.TryGetValue(name, out var g) ? g : null;
            }
        }
    }
}
