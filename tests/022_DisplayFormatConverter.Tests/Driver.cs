using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Display_Format_Converter.Tests
{
    // Runs in a process of its own (MONO_IOMAP=all, in the test's working directory): calls the converter's Main
    // with /AGK and works its form as a user does. K_SRC source folder (as the folder dialog would give it),
    // K_FORMAT index of the source format, K_OUT output formats (comma list of GS3_2630, GS2_1800, GS2_2600),
    // K_SETUP, K_MERGE (1 = merge all items), K_CFT client/farm/field for generic shapefiles. Message boxes are
    // printed and answered OK.
    static class Driver
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
        static string Env(string name) => Environment.GetEnvironmentVariable(name) ?? "";

        [STAThread]
        static void Main()
        {
            Form main = null;
            var timer = new Timer { Interval = 300 };
            timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        Console.WriteLine("MESSAGE " + f.Text + ": " + f.GetType().GetField("msgbox_text", Any)?.GetValue(f));
                        f.DialogResult = DialogResult.OK;
                        return;
                    }
                }
                if (main != null || (main = Application.OpenForms.Cast<Form>().FirstOrDefault()) == null) return;
                timer.Interval = 2000;
                main.BeginInvoke(new Action(() => Work(main)));
            };
            timer.Start();
            typeof(MainScreen).Assembly.EntryPoint.Invoke(null, null);
            Console.WriteLine("END");
        }

        static void Work(Form main)
        {
            // The folder dialog's answer: the source folder, then the format's own listing.
            typeof(MainScreen).GetField("selectedFolder", Any).SetValue(null, Env("K_SRC") + System.IO.Path.DirectorySeparatorChar);
            ListBox format = Field<ListBox>(main, "lbFormat");
            format.SelectedIndexChanged -= (EventHandler)Delegate.CreateDelegate(typeof(EventHandler), main, "lbFormat_SelectedIndexChanged");
            format.SelectedIndex = int.Parse(Env("K_FORMAT"));
            Call(main, "Browse_Formato");
            ListBox items = Field<ListBox>(main, "lbItems");
            Console.WriteLine("ITEMS " + string.Join(" | ", items.Items.Cast<object>()));
            for (int i = 0; i < items.Items.Count; i++) items.SetSelected(i, true);
            foreach (string output in Env("K_OUT").Split(','))
                Field<CheckBox>(main, "ckbOutJD" + output.Substring(4)).Checked = true;
            ComboBox setup = Field<ComboBox>(main, "cbxSetup");
            Console.WriteLine("SETUPS " + string.Join(", ", setup.Items.Cast<object>()));
            if (Env("K_SETUP") != "") setup.SelectedItem = Env("K_SETUP");
            Field<RadioButton>(main, Env("K_MERGE") == "1" ? "rbMergeTrue" : "rbMergeFalse").Checked = true;
            string[] cft = Env("K_CFT").Split('/');
            if (cft.Length == 3)
            {
                Field<TextBox>(main, "txtClient").Text = cft[0];
                Field<TextBox>(main, "txtFarm").Text = cft[1];
                Field<TextBox>(main, "txtField").Text = cft[2];
            }
            Call(main, "btnConvert_Click", null, EventArgs.Empty);
            Console.WriteLine("CONVERTED " + Field<ToolStripProgressBar>(main, "progressBar").Value);
            main.Close();
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, Any).GetValue(o);
        static object Call(object o, string name, params object[] args) => o.GetType().GetMethod(name, Any).Invoke(o, args);
    }
}
