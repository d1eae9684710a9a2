// Stand-in for the AutoCAD / Civil 3D / Map 3D host program (acad.exe): loads plug-in assemblies, calls their
// IExtensionApplication.Initialize, finds commands by [CommandMethod] on public types and runs the commands named on
// its command line, in a /b script or on standard input. Prompts are answered by the following lines of input.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace AcadStandIn
{
    class ChainReader : TextReader
    {
        readonly Queue<TextReader> readers;
        public ChainReader(params TextReader[] r) { readers = new Queue<TextReader>(r); }
        public override string ReadLine()
        {
            while (readers.Count > 0) { var l = readers.Peek().ReadLine(); if (l != null) return l; readers.Dequeue(); }
            return null;
        }
    }

    public static class AcadHost
    {
        static readonly Dictionary<string, MethodInfo> commands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        static readonly Dictionary<Type, object> instances = new Dictionary<Type, object>();
        static readonly Queue<string> pending = new Queue<string>();
        public static TextReader Input { get; set; }

        // How a plug-in's dialog is shown; tests replace it to drive the form through its own handlers.
        public static Func<Form, bool, DialogResult> DialogHandler { get; set; } = (f, modal) =>
        {
            if (modal) return f.ShowDialog();
            // A modeless form is run with Application.Run, which blocks until the form closes and
            // always returns OK, whereas AutoCAD's ShowModelessDialog returns at once and leaves
            // the form open.
            System.Windows.Forms.Application.Run(f); return DialogResult.OK;
        };
        internal static DialogResult ShowDialog(Form f, bool modal) => DialogHandler(f, modal);

        public static Document Document => AcApp.DocumentManager.MdiActiveDocument;

        public static Document New()
        {
            var d = new Document(new Database()); AcApp.DocumentManager.docs.Add(d); AcApp.DocumentManager.MdiActiveDocument = d; return d;
        }
        public static Document Open(string path)
        {
            // A missing file gives a new empty drawing that takes that file name, so a later QSAVE
            // writes there, whereas AutoCAD's Open fails on a file that does not exist.
            if (!File.Exists(path)) { var n = New(); n.Database.Filename = path; return n; }
            return AcApp.DocumentManager.Open(path);
        }

        internal static void Queue(string s) { foreach (var c in s.Replace("\r", "").Split('\n')) if (c.Trim().Length > 0) pending.Enqueue(c.Trim()); }
        // The next answer line of the input; null at the end.
        public static string ReadAnswer() => Input?.ReadLine();

        // Windows-style paths (c:\\...\\x.dll) as a script or a caller gives them
        static string Local(string path) => Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;

        // folders of the loaded plug-ins: their dependencies are looked up there by name (any version, as a binding redirect would)
        static readonly List<string> pluginDirs = new List<string>();
        public static Assembly Load(string path) { var f = Path.GetFullPath(Local(path)); pluginDirs.Add(Path.GetDirectoryName(f)); return Load(Assembly.LoadFrom(f)); }
        public static Assembly Load(Assembly asm)
        {
            Type[] types;
            try { types = asm.GetTypes(); } catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            foreach (var t in types.Where(t => t.IsVisible))
                foreach (var m in t.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                    foreach (CommandMethodAttribute a in m.GetCustomAttributes(typeof(CommandMethodAttribute), false))
                        commands[a.GlobalName] = m;
            foreach (var t in types.Where(t => t.IsVisible && !t.IsAbstract && typeof(IExtensionApplication).IsAssignableFrom(t)))
            {
                try { ((IExtensionApplication)Activator.CreateInstance(t)).Initialize(); }
                catch (System.Exception e) { Console.WriteLine("\n" + t.FullName + ".Initialize: " + (e.InnerException ?? e).Message); }
            }
            Console.WriteLine("\nLoaded " + asm.GetName().Name);
            return asm;
        }

        // Runs one command line: a plug-in command or a host command (NETLOAD, OPEN, SAVE, QSAVE, SELECT, (setq ...)).
        public static bool Run(string line)
        {
            line = line.Trim(); if (line.Length == 0) return true;
            Console.WriteLine("Command: " + line);
            // Only a symbol and one literal are read: a quoted string, an integer, a real, or else
            // the raw text, so (setq x (+ 1 2)) stores the string "(+ 1 2)" where AutoLISP would
            // store 3.
            if (line.StartsWith("(setq ", StringComparison.OrdinalIgnoreCase) && line.EndsWith(")"))
            {
                var body = line.Substring(6, line.Length - 7).Trim(); int sp = body.IndexOf(' ');
                var name = body.Substring(0, sp); var val = body.Substring(sp + 1).Trim();
                object v = val.StartsWith("\"") ? val.Trim('"') : int.TryParse(val, NumberStyles.Integer, CultureInfo.InvariantCulture, out var i) ? i
                    : double.TryParse(val, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? (object)d : val;
                Document.SetLispSymbol(name, v); return true;
            }
            // Every other AutoLISP expression is refused with the undefined-function message, even
            // one AutoCAD would evaluate.
            if (line.StartsWith("(")) { Console.WriteLine("; error: no function definition: " + line.Trim('(', ')', ' ').Split(' ')[0]); return false; }
            var parts = line.Split(new[] { ' ' }, 2); var cmd = parts[0].TrimStart('_', '.'); var arg = parts.Length > 1 ? parts[1].Trim().Trim('"') : null;
            switch (cmd.ToUpperInvariant())
            {
                case "NETLOAD": Load(arg ?? ReadAnswer()); return true;
                case "OPEN": Open(Local(arg ?? ReadAnswer())); return true;
                case "NEW": New(); return true;
                case "SAVE": case "SAVEAS": Document.Database.SaveAs(Local(arg ?? ReadAnswer()), DwgVersion.Current); return true;
                case "QSAVE": Document.Database.SaveAs(Document.Database.Filename, DwgVersion.Current); return true;
                // SELECT takes hexadecimal entity handles from its argument and makes them the
                // implied selection instead of prompting for objects as AutoCAD does, so SELECT
                // 2A,2B picks handles 0x2A and 0x2B.
                case "SELECT":
                    var ids = (arg ?? "").Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(h => Document.Database.GetObjectId(false, new Handle(Convert.ToInt64(h, 16)), 0)).ToArray();
                    Document.Editor.SetImpliedSelection(new Autodesk.AutoCAD.EditorInput.SelectionSet(ids)); return true;
            }
            if (!commands.TryGetValue(cmd, out var m)) { Console.WriteLine("Unknown command \"" + cmd.ToUpperInvariant() + "\".  Press F1 for help."); return false; }
            try
            {
                object target = null;
                // The object is kept per class and shared by every document here, while AutoCAD
                // creates one per document.
                if (!m.IsStatic)
                {
                    // instance commands: one object of the class per document, created on first use
                    if (!instances.TryGetValue(m.DeclaringType, out target)) instances[m.DeclaringType] = target = Activator.CreateInstance(m.DeclaringType);
                }
                m.Invoke(target, null);
                return true;
            }
            catch (TargetInvocationException e) { Console.WriteLine("\nException in " + cmd + " command: " + e.InnerException); return false; }
            catch (System.Exception e) { Console.WriteLine("\nException in " + cmd + " command: " + e); return false; }
            finally { while (pending.Count > 0) Run(pending.Dequeue()); }
        }

        static string NextCommand(Queue<string> cmdline)
        {
            if (cmdline.Count > 0) return cmdline.Dequeue();
            if (pending.Count > 0) return pending.Dequeue();
            return ReadAnswer();
        }

        // acad.exe [/ld file] [/product name] [/b script] [plugin.dll ...] [drawing] [COMMAND ...]
        // A drawing given on the command line is saved back to its file at the end.
        [STAThread]
        public static int Main(string[] args)
        {
            // Started as "<AcadLocation>\\acad.exe" the exe's folder is not searched: its assemblies are looked up there.
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                var name = new AssemblyName(e.Name).Name;
                var loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name);
                if (loaded != null) return loaded;
                foreach (var d in new[] { Path.GetDirectoryName(Local(typeof(AcadHost).Assembly.Location)) }.Concat(pluginDirs))
                {
                    var f = Path.Combine(d, name + ".dll");
                    if (File.Exists(f)) return Assembly.LoadFrom(f);
                }
                return null;
            };
            Input = Console.In;
            var cmdline = new Queue<string>(); string drawing = null; string script = null; var plugins = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                var a = args[i];
                // These options are echoed and skipped with their value, not acted on as acad.exe
                // does.
                if (a.Equals("/ld", StringComparison.OrdinalIgnoreCase) || a.Equals("/product", StringComparison.OrdinalIgnoreCase) || a.Equals("/p", StringComparison.OrdinalIgnoreCase))
                { Console.WriteLine("(" + a + " " + (i + 1 < args.Length ? args[i + 1] : "") + ")"); i++; continue; }
                if (a.Equals("/b", StringComparison.OrdinalIgnoreCase)) { script = args[++i]; continue; }
                if (a.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)) { plugins.Add(a); continue; }
                if (drawing == null && cmdline.Count == 0 && (a.EndsWith(".dwj", StringComparison.OrdinalIgnoreCase) || a.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) || File.Exists(a)))
                { drawing = a; continue; }
                cmdline.Enqueue(a);
            }
            Console.WriteLine("AutoCAD stand-in host");
            if (drawing != null) Open(drawing); else New();
            foreach (var p in plugins) Load(p);
            if (script != null)
            {
                // the script's lines first, then standard input
                if (!File.Exists(Local(script))) Console.WriteLine("Script file " + script + " not found.");
                else Input = new ChainReader(new StringReader(File.ReadAllText(Local(script))), Console.In);
            }
            string c;
            while ((c = NextCommand(cmdline)) != null)
            {
                var u = c.Trim().ToUpperInvariant();
                if (u == "QUIT" || u == "EXIT" || u == "_QUIT") break;
                Run(c);
            }
            if (drawing != null) { Document.Database.SaveAs(drawing, DwgVersion.Current); Console.WriteLine("Saved " + drawing); }
            return 0;
        }
    }
}
