using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AcadStandIn;

namespace MELROVAN.Tests
{
    // Runs in a process of its own: the stand-in host's Main with the test's arguments. Message boxes are printed and
    // answered OK, questions Yes; a dialog a command opens is worked through its own handlers by the scenario named in ACAD_SCENARIO.
    static class Driver
    {
        internal const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        [STAThread]
        static int Main(string[] args)
        {
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        Console.WriteLine("MESSAGE " + f.Text + ": " + f.GetType().GetField("msgbox_text", Any)?.GetValue(f));
                        // a question (Yes/No: more than one button) is answered Yes
                        f.DialogResult = f.Controls.OfType<Button>().Count() > 1 ? DialogResult.Yes : DialogResult.OK;
                    }
            };
            timer.Start();
            string scenario = Environment.GetEnvironmentVariable("ACAD_SCENARIO") ?? "";
            AcadHost.DialogHandler = (form, modal) =>
            {
                Console.WriteLine("DIALOG " + form.GetType().Name + (modal ? " (modal)" : " (modeless)"));
                form.Show();
                Application.DoEvents();
                Scenarios.Work(scenario, form);
                Application.DoEvents();
                if (!form.IsDisposed) form.Close();
                return form.DialogResult;
            };
            return AcadHost.Main(args);
        }

        internal static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, Any).GetValue(o);
        internal static object Call(object o, string name, params object[] args) => o.GetType().GetMethod(name, Any).Invoke(o, args);
        internal static void Click(object o, string handler) => Call(o, handler, null, EventArgs.Empty);
    }
}
