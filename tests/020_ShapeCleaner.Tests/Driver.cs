using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace ShapeCleaner.Tests
{
    // Runs in a process of its own: calls ShapeCleaner's Main and, once its form is open, works it as a
    // user does. SC_SHP is the shapefile taken in place of the file dialog of btnSHP (what btnSHP_Click does
    // with the chosen name); SC_FIELD the field node to select; SC_READ=1 clicks "Ler"; SC_MIN/SC_MAX are
    // typed into the range boxes; SC_2D and SC_FILTER set the check boxes; then "Processar" is clicked, the
    // closing message box is answered, and the form's texts are printed.
    static class Driver
    {
        static int step;

        [STAThread]
        static void Main()
        {
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f is ShapeClean && f.Visible);
                if (form == null) return;
                foreach (Form other in Application.OpenForms.Cast<Form>().Where(f => !(f is ShapeClean)).ToList())
                {
                    Console.WriteLine("MESSAGE " + string.Join(" | ", other.Controls.Cast<Control>().Select(c => c.Text).Where(t => t != "")).Replace("\n", " "));
                    other.BeginInvoke(new Action(other.Close));
                }
                if (Field<BackgroundWorker>(form, "bgw").IsBusy) return;
                switch (step++)
                {
                    case 0:
                        Field<BackgroundWorker>(form, "bgw").RunWorkerCompleted += (o, a) => { if (a.Error != null) Console.WriteLine("ERROR " + a.Error.GetType().Name + ": " + a.Error.Message + " " + a.Error.StackTrace); };
                        string shp = Environment.GetEnvironmentVariable("SC_SHP");
                        form.GetType().GetField("_shapefile", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(form, shp);
                        form.GetType().GetMethod("BuscaAttList", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { shp });
                        var tree = Field<TreeView>(form, "tree");
                        Console.WriteLine("FIELDS " + string.Join(",", tree.Nodes.Cast<TreeNode>().Select(n => n.Text + (n.Checked ? "+" : "-"))));
                        Console.WriteLine("2D " + Field<CheckBox>(form, "ckb2D").Enabled);
                        string field = Environment.GetEnvironmentVariable("SC_FIELD");
                        if (!string.IsNullOrEmpty(field)) tree.SelectedNode = tree.Nodes.Cast<TreeNode>().First(n => n.Text == field);
                        if (Environment.GetEnvironmentVariable("SC_READ") == "1") Field<Button>(form, "btnLer").PerformClick();
                        break;
                    case 1:
                        Console.WriteLine("RANGE " + Field<TextBox>(form, "txtMin").Text + " " + Field<TextBox>(form, "txtMax").Text + " " + Field<CheckBox>(form, "ckbFiltra").Checked);
                        if (Environment.GetEnvironmentVariable("SC_MIN") != null) Field<TextBox>(form, "txtMin").Text = Environment.GetEnvironmentVariable("SC_MIN");
                        if (Environment.GetEnvironmentVariable("SC_MAX") != null) Field<TextBox>(form, "txtMax").Text = Environment.GetEnvironmentVariable("SC_MAX");
                        Field<CheckBox>(form, "ckb2D").Checked = Environment.GetEnvironmentVariable("SC_2D") == "1";
                        if (Environment.GetEnvironmentVariable("SC_FILTER") != null) Field<CheckBox>(form, "ckbFiltra").Checked = Environment.GetEnvironmentVariable("SC_FILTER") == "1";
                        Field<Button>(form, "btnProcessa").PerformClick();
                        break;
                    default:
                        timer.Stop();
                        Console.WriteLine("STATUS " + form.GetType().GetField("status", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form).GetType().GetProperty("Text").GetValue(Field<object>(form, "status")));
                        Application.Exit();
                        break;
                }
            };
            timer.Start();
            typeof(ShapeClean).Assembly.GetType("ShapeCleaner.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }
}
