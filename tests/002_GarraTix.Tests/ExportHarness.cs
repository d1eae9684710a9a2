/*
 * Gives dialog tests a scratch install folder, licence switches and reflection helpers, so a test
 * can open the EXPORT dialog on fields it builds, drive it through its private handlers and read
 * the written files back. The constructor builds the folder tree, points GarraTix.Utils.basePath
 * at it and starts a timer that records and closes every modal form. Dispose closes the dialogs
 * Open registered, clears AGE_ALLOWED_LIMITS and deletes the folder. A test calls Open, then
 * Choose, any Check calls, then Ok, and then inspects outDir or boxes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Teltano.FieldData;
using Xunit;

namespace GarraTix.Tests
{
    /// <summary>
    /// Drives the EXPORT dialog as a user would (brand, options, folder, OK) through its own handlers, on fields
    /// the test builds, in a scratch folder laid out as an install (CONFIG\RallaRia\Setups with one setup, the
    /// default GS3_2630 setup). Tests begin behind the licence checks by setting the checks' cached results.
    /// Message boxes the dialog opens are closed by a timer and recorded.
    /// </summary>
    public abstract class ExportHarness : IDisposable
    {
        /// <summary>
        /// Matches instance and static members of any visibility, so private handlers, control
        /// fields and static caches can be reached by name.
        /// </summary>
        protected const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
        /// <summary>
        /// The assembly holding EXPORT; SetStatic and Licensed look types up in it by full name.
        /// </summary>
        protected static readonly Assembly Gx = typeof(EXPORT).Assembly;
        /// <summary>
        /// Each harness instance gets its own folder under the temp path, named from the first 8
        /// hex digits of a new Guid.
        /// </summary>
        protected readonly string work = Path.Combine(Path.GetTempPath(), "garratix_exp_" + Guid.NewGuid().ToString("N").Substring(0, 8));
        protected readonly string outDir;
        /// <summary>
        /// One entry per modal form the timer closed, as "title: text", in closing order; tests
        /// assert on it and may Clear it between steps.
        /// </summary>
        protected readonly List<string> boxes = new List<string>();
        /// <summary>
        /// A WinForms timer only ticks while a message loop runs: during the DoEvents calls here,
        /// or inside the nested loop of a modal box, which is how a box opened by a handler gets
        /// closed and lets that handler return.
        /// </summary>
        readonly Timer guard = new Timer { Interval = 300 };
        /// <summary>
        /// Every dialog Open created, so Dispose can close and dispose it.
        /// </summary>
        readonly List<Form> forms = new List<Form>();

        protected ExportHarness()
        {
            Directory.CreateDirectory(work);
            outDir = Path.Combine(work, "out");
            Directory.CreateDirectory(outDir);
            // The install layout the dialog looks for (its paths are joined with '\', which Mono on Linux
            // keeps in the name unless MONO_IOMAP maps it; the checks mended for Mono use the system separator).
            string setups = Path.Combine(work, "CONFIG", "RallaRia", "Setups", "Setup1");
            Directory.CreateDirectory(setups);
            File.WriteAllText(Path.Combine(setups, "setup.fds"), "SETUP1");
            // The same setup again under a name joined with '\'; where '/' is the separator this
            // is one directory whose name holds backslashes, and where '\' is the separator it is
            // the folder made above.
            Directory.CreateDirectory(Path.Combine(work, "CONFIG\\RallaRia\\Setups", "Setup1"));
            File.WriteAllText(Path.Combine(work, "CONFIG\\RallaRia\\Setups", "Setup1", "setup.fds"), "SETUP1");
            // The default setup folder under the backslash-joined name, left without a setup.fds;
            // RallaRiaLaysTheChosenSetupIntoTheCard expects the chosen setup's text in it after an
            // export.
            Directory.CreateDirectory(Path.Combine(work, "CONFIG\\RallaRia\\Default\\GS3_2630", "AgroCAD\\RCD\\VALVIDEX"));
            // The default setup as installed (the Mono checks of the exporter take the system separator).
            string def = Path.Combine(work, "CONFIG", "RallaRia", "Default", "GS3_2630", "AgroCAD", "RCD", "VALVIDEX");
            Directory.CreateDirectory(def);
            // The "DEFAULT" text lets a test tell this file apart from the "SETUP1" copies.
            File.WriteAllText(Path.Combine(def, "setup.fds"), "DEFAULT");
            // Paths the dialog builds from basePath now land in the scratch folder.
            SetStatic("GarraTix.Utils", "basePath", work);
            // Only modal forms are touched, so the dialogs shown with Show stay open. The list is
            // snapshotted with ToList because Close changes Application.OpenForms during the loop.
            // The text comes from a msgbox_text field when the form's type has one, otherwise from
            // the texts of its top-level controls joined by spaces.
            guard.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    boxes.Add(f.Text + ": " + (f.GetType().GetField("msgbox_text", Any)?.GetValue(f) ?? string.Join(" ", f.Controls.Cast<Control>().Select(c => c.Text))));
                    f.Close();
                }
            };
            // Started in the constructor so boxes shown while Open runs are recorded too.
            guard.Start();
        }

        public void Dispose()
        {
            // Disposed first so no tick fires while the forms are closed below.
            guard.Dispose();
            // Failures are swallowed so one form that cannot close does not stop the rest of the
            // cleanup.
            foreach (var f in forms) { try { f.Close(); f.Dispose(); } catch { } }
            // Clears the static allow-list the area test sets, so the next test starts with null.
            AGE.AGENGINE.AGE_ALLOWED_LIMITS = null;
            // A failed delete, for example of a file still open, is ignored.
            try { Directory.Delete(work, true); } catch { }
        }

        /// <summary>
        /// Tries a field of that name first, then a property. An unknown type or a name that is
        /// neither ends in a NullReferenceException.
        /// </summary>
        protected static void SetStatic(string type, string name, object value)
        {
            var t = Gx.GetType(type);
            var f = t.GetField(name, Any);
            if (f != null) f.SetValue(null, value); else t.GetProperty(name, Any).SetValue(null, value);
        }

        /// <summary>Sets the cached results of the licence checks the export paths ask (those that keep one).</summary>
        protected static void Licensed(bool on)
        {
            // Six Licensing types, one in Gx and one in each Teltano assembly, found through a
            // type that assembly is known to hold. Each must have a static "authorized" property,
            // which is set to on.
            foreach (var t in new[] { Gx.GetType("GarraTix.Licensing"), typeof(Teltano.GeoAPI.Featureset).Assembly.GetType("Teltano.GeoAPI.Licensing"),
                typeof(Teltano.FieldData.Point).Assembly.GetType("Teltano.FieldData.Licensing"), typeof(Teltano.ISOXML.ISOXML_EXPORT).Assembly.GetType("Teltano.ISOXML.Licensing"),
                typeof(Teltano.JD.JD_EXPORT).Assembly.GetType("Teltano.JD.Licensing"), typeof(Teltano.BRIMETO.BRIMETO_EXPORT).Assembly.GetType("Teltano.BRIMETO.Licensing") })
                t.GetProperty("authorized", Any).SetValue(null, on);
        }

        /// <summary>
        /// Instance fields looked up on the object's runtime type; private fields declared on a
        /// base class are not found.
        /// </summary>
        protected static object Get(object o, string name) => o.GetType().GetField(name, Any).GetValue(o);
        protected static void Set(object o, string name, object v) => o.GetType().GetField(name, Any).SetValue(o, v);
        /// <summary>
        /// Takes the first method whose name and parameter count match, so overloads of the same
        /// arity resolve in reflection's order. The inner exception of a TargetInvocationException
        /// is rethrown with its own stack, so a test sees the handler's exception itself; the
        /// trailing throw is never reached because Throw always throws.
        /// </summary>
        protected static object Call(object o, string name, params object[] args)
        {
            try { return o.GetType().GetMethods(Any).First(m => m.Name == name && m.GetParameters().Length == args.Length).Invoke(o, args); }
            catch (TargetInvocationException e) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw(); throw; }
        }
        /// <summary>
        /// Typed Get, used for the dialog's control fields.
        /// </summary>
        protected static T C<T>(object form, string name) => (T)Get(form, name);

        protected static Point Pt(double x, double y) => new Point(x, y);
        /// <summary>
        /// A closed ring of five points, with the first repeated at the end. For example,
        /// Square(-47.01, -22.01, 0.01) spans x -47.01..-47.00 and y -22.01..-22.00, and its rings
        /// read back with 5 coordinates.
        /// </summary>
        protected static List<Point> Square(double x, double y, double d) =>
            new List<Point> { Pt(x, y), Pt(x + d, y), Pt(x + d, y + d), Pt(x, y + d), Pt(x, y) };

        /// <summary>A field near -47/-22 (4326): boundary with an obstacle, AB line, AB curve, two adaptive curves, flag.</summary>
        protected static Field MakeField(string client, string farm, string name, double x = -47.01, double y = -22.01)
        {
            // The obstacle, with side 0.001 at offset 0.004, lies inside the 0.01 boundary. Both
            // adaptive curves share Name "Adp" and Group "G1", which the BRIMETO tests count as
            // two patterns. The default x of -47.01 is the MinX the shapefile test reads back.
            return new Field
            {
                ClientName = client, FarmName = farm, FieldName = name,
                Boundaries = new List<Boundary>
                {
                    new Boundary { Type = Boundary.BoundaryType.External, Name = name, Points = Square(x, y, 0.01) },
                    new Boundary { Type = Boundary.BoundaryType.Internal, Name = "Obst", Points = Square(x + 0.004, y + 0.004, 0.001) },
                },
                ABLines = new List<ABLine> { new ABLine { Name = "AB1", A = Pt(x + 0.001, y + 0.001), B = Pt(x + 0.009, y + 0.001) } },
                ABCurves = new List<ABCurve> { new ABCurve { Name = "Curve1", Points = new List<Point> { Pt(x + 0.001, y + 0.002), Pt(x + 0.005, y + 0.003), Pt(x + 0.009, y + 0.002) } } },
                Adaptives = new List<AdaptiveCurve>
                {
                    new AdaptiveCurve { Name = "Adp", Group = "G1", Points = new List<Point> { Pt(x + 0.001, y + 0.005), Pt(x + 0.009, y + 0.006) } },
                    new AdaptiveCurve { Name = "Adp", Group = "G1", Points = new List<Point> { Pt(x + 0.001, y + 0.007), Pt(x + 0.009, y + 0.008) } },
                },
                Flags = new List<Flag> { new Flag { Name = "Rock", Point = Pt(x + 0.002, y + 0.008) } },
            };
        }

        /// <summary>
        /// Same client, different farms; the second field sits 0.02 lower on both axes, at x
        /// -47.03..-47.02, so the two squares do not overlap.
        /// </summary>
        protected static List<Field> TwoFields() => new List<Field> { MakeField("Client A", "Farm 1", "Field 1"), MakeField("Client A", "Farm 2", "Field 2", -47.03, -22.03) };

        /// <summary>The dialog in field mode as the start opens it, shown.</summary>
        protected EXPORT Open(List<Field> fields, bool block = false)
        {
            // The licence caches are set before the dialog is built, so checks made while it is
            // constructed and shown see them.
            Licensed(true);
            // 4326 is the EPSG code of the fields' longitude/latitude points; with block true the
            // dialog keeps only fields listed in AGE_ALLOWED_LIMITS, as the area test shows.
            var f = new EXPORT("not-a-licence", 4326, fields, block);
            forms.Add(f);
            // Shown without blocking so the test keeps control; DoEvents lets the Shown handlers
            // and the timer run.
            f.Show();
            Application.DoEvents();
            return f;
        }

        /// <summary>
        /// Featureset mode takes no blocking flag; the tree then offers SHP alone.
        /// </summary>
        protected EXPORT Open(List<Teltano.GeoAPI.Featureset> featuresets)
        {
            Licensed(true);
            var f = new EXPORT("not-a-licence", 4326, featuresets);
            forms.Add(f);
            f.Show();
            Application.DoEvents();
            return f;
        }

        /// <summary>Picks the brand in the brand tree and the target folder, as the user does.</summary>
        protected static void Choose(EXPORT f, string brand, string folder)
        {
            // Nodes are found by their key, which is the brand name; after setting the selection,
            // the AfterSelect handler is called directly with ByMouse, as a click would raise it.
            var brands = C<TreeView>(f, "treeBrands");
            var node = brands.Nodes[brand];
            brands.SelectedNode = node;
            Call(f, "treeBrands_AfterSelect", brands, new TreeViewEventArgs(node, TreeViewAction.ByMouse));
            // The folder goes into both private folder fields and the text box, and OK is enabled
            // by hand, in place of the dialog's folder picker.
            Set(f, "_selectedFolder", folder);
            Set(f, "_mappedFolder", folder);
            C<TextBox>(f, "txtFolder").Text = folder;
            C<Button>(f, "btnOK").Enabled = true;
            Application.DoEvents();
        }

        /// <summary>
        /// Setting Checked raises the box's CheckedChanged handlers, as a click does.
        /// </summary>
        protected static void Check(EXPORT f, string box, bool on = true) => C<CheckBox>(f, box).Checked = on;

        protected void Ok(EXPORT f)
        {
            // Exceptions from the handler reach the test through Call; the loop then pumps
            // messages for about 500 ms (10 × 50 ms), so posted work finishes and the timer closes
            // the result boxes.
            Call(f, "btnOK_Click", null, EventArgs.Empty);
            for (int i = 0; i < 10; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(50); }
        }

        protected static List<NetTopologySuite.Features.Feature> Shp(params string[] parts)
        {
            string path = Path.Combine(parts);
            // When the file is missing, the message lists the files of its folder, or of the temp
            // folder if that folder does not exist either.
            Assert.True(File.Exists(path), path + " missing; have: " + string.Join(", ", Directory.GetFiles(Path.GetDirectoryName(path) is string d && Directory.Exists(d) ? d : Path.GetTempPath()).Select(Path.GetFileName)));
            return NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(path).ToList();
        }

        /// <summary>
        /// Paths relative to dir with '/' separators, sorted, e.g. "DJI/ShapeFile/Boundary.shp".
        /// dir must have no trailing separator, because Substring skips exactly one character after
        /// it.
        /// </summary>
        protected static IEnumerable<string> Files(string dir) =>
            Directory.GetFiles(dir, "*", SearchOption.AllDirectories).Select(p => p.Substring(dir.Length + 1).Replace('\\', '/')).OrderBy(p => p);
    }
}
