using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace DORBELIO.Tests
{
    // Runs in a process of its own (MONO_IOMAP=all, working directory with c:\teltano\agrocad\data\
    // ltransfer.txt): calls DORBELIO's Main, clicks "Converter para Shapefiles", answers the folder
    // dialog with DORBELIO_OUT and prints and closes every message box; then clicks DORBELIO_THEN if set. With DORBELIO_LICENSED=1
    // it first sets the FIELDDATA check's cached result, as a test may.
    static class Driver
    {
        [STAThread]
        static void Main()
        {
            if (Environment.GetEnvironmentVariable("DORBELIO_LICENSED") == "1")
                typeof(Teltano.FieldData.Point).Assembly.GetType("Teltano.FieldData.Licensing")
                    .GetProperty("authorized", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, true);
            string output = Environment.GetEnvironmentVariable("DORBELIO_OUT");
            bool clicked = false, then = false;
            var timer = new Timer { Interval = 300 };
            timer.Tick += (s, e) =>
            {
                var main = Application.OpenForms.OfType<Form1>().FirstOrDefault();
                if (main == null) return;
                if (clicked && !then && Environment.GetEnvironmentVariable("DORBELIO_THEN") is string second)
                {
                    // A second button once the first click has done its work (the form still open).
                    then = true;
                    main.BeginInvoke(new Action(() => Field<Button>(main, second).PerformClick()));
                    return;
                }
                if (!clicked)
                {
                    clicked = true;
                    Console.WriteLine("FORM " + string.Join(" | ", main.Controls.Cast<Control>().Select(c => c.Text).Where(t => t != "")));
                    main.BeginInvoke(new Action(() => Field<Button>(main, "btnCvt").PerformClick()));
                    return;
                }
                // Mono's folder dialog is a form the dialog object holds; answered with the folder.
                var dialog = Field<FolderBrowserDialog>(main, "folderBrowserDialog1");
                var dialogForm = (Form)typeof(CommonDialog).GetField("form", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dialog);
                if (dialogForm != null && dialogForm.Visible)
                {
                    Console.WriteLine("FOLDER " + dialog.Description);
                    typeof(FolderBrowserDialog).GetField("selectedPath", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(dialog, output);
                    dialogForm.DialogResult = DialogResult.OK;
                }
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (form != main && form.Visible)
                    {
                        var text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(form);
                        Console.WriteLine("MESSAGE " + (text ?? form.Text));
                        form.DialogResult = DialogResult.OK;
                    }
                }
            };
            timer.Start();
            typeof(Form1).Assembly.GetType("DORBELIO.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
            Console.WriteLine("EXIT");
        }

        static System.Collections.Generic.IEnumerable<Control> All(Control c)
        {
            foreach (Control child in c.Controls)
            {
                yield return child;
                foreach (var g in All(child)) yield return g;
            }
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }
}
