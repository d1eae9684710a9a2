using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AcadStandIn;

namespace AGE.Tests
{
    // Runs in a process of its own: the stand-in host's Main with the test's arguments; the dialog an AGE command opens
    // is worked through its own handlers as ACAD_SCENARIO says, message boxes are printed and answered OK.
    static class Driver
    {
        /// <summary>
        /// These flags together find fields and handlers whether private or public, static or
        /// instance.
        /// </summary>
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        [STAThread]
        static int Main(string[] args)
        {
            // A Forms timer ticks only while the UI thread pumps messages, as in a modal message
            // box's own loop or in DoEvents, which is when boxes need answering.
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                // OpenForms is copied first because answering a box closes it and changes the
                // collection being walked.
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        // The text comes from the box's private msgbox_text field; if that field
                        // is absent, ?. leaves nothing after the colon.
                        Console.WriteLine("MESSAGE " + f.Text + ": " + f.GetType().GetField("msgbox_text", Any)?.GetValue(f));
                        // Setting DialogResult on a modally shown form ends its modal loop, as
                        // pressing OK would.
                        f.DialogResult = DialogResult.OK;
                    }
            };
            timer.Start();
            string scenario = Environment.GetEnvironmentVariable("ACAD_SCENARIO") ?? "";
            // The dialog is shown modelessly so Work runs on this thread. The first DoEvents lets
            // Load and layout run before controls are set; the second handles what the clicks
            // posted.
            AcadHost.DialogHandler = (form, modal) =>
            {
                Console.WriteLine("DIALOG " + form.GetType().Name);
                form.Show();
                Application.DoEvents();
                Work(scenario, form);
                Application.DoEvents();
                // A handler may already have closed and disposed the form, so Close is skipped
                // then; the result returned is whatever the handlers set.
                if (!form.IsDisposed) form.Close();
                return form.DialogResult;
            };
            // The host's return value becomes the process exit code.
            return AcadHost.Main(args);
        }

        /// <summary>
        /// GetField and GetMethod give null for a missing name, so a renamed field or handler fails
        /// here with a NullReferenceException. Click passes a null sender, so a handler that reads
        /// sender sees null.
        /// </summary>
        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, Any).GetValue(o);
        static void Click(object o, string handler) => o.GetType().GetMethod(handler, Any).Invoke(o, new object[] { null, EventArgs.Empty });

        static void Work(string scenario, Form f)
        {
            switch (scenario)
            {
                case "furrows":
                    Field<RadioButton>(f, "rbGC").Checked = true;
                    Field<NumericUpDown>(f, "nrEspCurvas").Value = 6;
                    Field<NumericUpDown>(f, "nrLinhas").Value = 4;
                    Console.WriteLine("CROPSPC " + Field<NumericUpDown>(f, "nrEspac").Value);
                    Click(f, "btnTornar_Click");
                    Click(f, "button1_Click");
                    break;
                case "furrows-headland":
                    Field<RadioButton>(f, "rbG").Checked = true;
                    Field<NumericUpDown>(f, "nrPassadas").Value = 3;
                    Click(f, "button4_Click");
                    break;
                case "grid":
                    Field<NumericUpDown>(f, "nrD").Value = 200;
                    Console.WriteLine("AREA " + Field<NumericUpDown>(f, "nrA").Value);
                    Field<RadioButton>(f, "rbAmbos").Checked = true;
                    Click(f, "btnDesenhar_Click");
                    break;
                case "mapgrid":
                    Field<NumericUpDown>(f, "nrEspX").Value = 250;
                    Field<NumericUpDown>(f, "nrEspY").Value = 500;
                    Field<NumericUpDown>(f, "nrHtxt").Value = 4;
                    Click(f, "btnDesenhar_Click");
                    break;
                case "legenda":
                    // The list is taken from the form's own controls, or from the lvLegenda field
                    // when it sits inside a container.
                    var lv = f.Controls.OfType<ListView>().FirstOrDefault() ?? Field<ListView>(f, "lvLegenda");
                    // " COLOR " and the first subitem's back colour, as eight hex ARGB digits, are
                    // added only for items whose subitems keep their own style.
                    foreach (ListViewItem it in lv.Items)
                        Console.WriteLine("ROW " + string.Join("|", it.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text))
                            + (it.UseItemStyleForSubItems ? "" : " COLOR " + it.SubItems[0].BackColor.ToArgb().ToString("X8")));
                    Click(f, "btnInserir_Click");
                    break;
                default:
                    Console.WriteLine("(dialog closed untouched)");
                    break;
            }
        }
    }
}
