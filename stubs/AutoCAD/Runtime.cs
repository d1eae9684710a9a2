// Stand-in for Autodesk.AutoCAD.Runtime (command attribute, extension interface, RXClass) of the AutoCAD host.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Runtime
{
    [Flags]
    public enum CommandFlags { Modal = 0, Transparent = 1, UsePickSet = 2, Redraw = 4, NoHistory = 8, Session = 0x200000 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class CommandMethodAttribute : Attribute
    {
        public string GroupName { get; }
        public string GlobalName { get; }
        public string LocalizedNameId { get; }
        public CommandFlags Flags { get; }
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public CommandMethodAttribute(string globalName, CommandFlags flags) { GlobalName = globalName; Flags = flags; }
        public CommandMethodAttribute(string groupName, string globalName, CommandFlags flags) { GroupName = groupName; GlobalName = globalName; Flags = flags; }
        public CommandMethodAttribute(string groupName, string globalName, string localizedNameId, CommandFlags flags)
        { GroupName = groupName; GlobalName = globalName; LocalizedNameId = localizedNameId; Flags = flags; }
    }

    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    public enum ErrorStatus { OK = 0, NotApplicable = 3, InvalidInput = 5, KeyNotFound = 12, NullObjectId = 45, WasErased = 85, PointNotOnEntity = 108, OutOfRange = 101 }

    public class Exception : System.Exception
    {
        public ErrorStatus ErrorStatus { get; }
        public Exception() { }
        /// <summary>
        /// The message is the bare enum name, such as KeyNotFound, while AutoCAD's own exceptions
        /// carry messages with an e prefix, such as eKeyNotFound.
        /// </summary>
        public Exception(ErrorStatus s) : base(s.ToString()) { ErrorStatus = s; }
        public Exception(ErrorStatus s, string message) : base(message) { ErrorStatus = s; }
    }

    public class RXClass
    {
        public string Name { get; }
        public string DxfName { get; }
        RXClass(string name, string dxf) { Name = name; DxfName = dxf; }

        static readonly Dictionary<string, RXClass> known = new Dictionary<string, RXClass>();
        // DXF names of the classes the plug-ins filter by; other classes get AcDb<Type> / upper-case type name.
        static readonly Dictionary<string, string[]> names = new Dictionary<string, string[]>
        {
            { "Polyline", new[] { "AcDbPolyline", "LWPOLYLINE" } },
            { "Polyline2d", new[] { "AcDb2dPolyline", "POLYLINE" } },
            { "Polyline3d", new[] { "AcDb3dPolyline", "POLYLINE" } },
            { "Vertex2d", new[] { "AcDb2dVertex", "VERTEX" } },
            { "PolylineVertex3d", new[] { "AcDb3dPolylineVertex", "VERTEX" } },
            { "DBPoint", new[] { "AcDbPoint", "POINT" } },
            { "DBText", new[] { "AcDbText", "TEXT" } },
            { "MText", new[] { "AcDbMText", "MTEXT" } },
            { "Line", new[] { "AcDbLine", "LINE" } },
            { "Circle", new[] { "AcDbCircle", "CIRCLE" } },
            { "Hatch", new[] { "AcDbHatch", "HATCH" } },
            { "Table", new[] { "AcDbTable", "ACAD_TABLE" } },
            { "BlockReference", new[] { "AcDbBlockReference", "INSERT" } },
            { "AttributeReference", new[] { "AcDbAttribute", "ATTRIB" } },
            { "AttributeDefinition", new[] { "AcDbAttributeDefinition", "ATTDEF" } },
            { "TinSurface", new[] { "AeccDbSurfaceTin", "AECC_TIN_SURFACE" } },
            { "TinVolumeSurface", new[] { "AeccDbSurfaceTinVolume", "AECC_TINVOLUME_SURFACE" } },
        };

        public static RXClass GetClass(Type t)
        {
            lock (known)
            {
                if (!known.TryGetValue(t.FullName, out var c))
                {
                    c = names.TryGetValue(t.Name, out var n) ? new RXClass(n[0], n[1]) : new RXClass("AcDb" + t.Name, t.Name.ToUpperInvariant());
                    known[t.FullName] = c;
                }
                return c;
            }
        }
        public override string ToString() => Name;
    }
}
