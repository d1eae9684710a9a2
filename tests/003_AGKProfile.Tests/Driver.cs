using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;

namespace AGK_Profile.Tests
{
    // Runs in a process of its own (scratch HOME, so Mono's registry is scratch): calls AGK_Profile's
    // Main and, once TELA_CONFIG is open, works it as a user would, step by step from AGK_STEPS
    // (';'-separated):
    //   opt:VAR=text    click the value cell of option VAR, type text, press Enter
    //   lay:VAR=text    the same for the name cell of layer VAR
    //   cor:VAR=R,G,B   click the colour cell of layer VAR and pick the colour in the colour dialog
    //   tp:1|0, upd:1|0 tick or untick the quick-access bar / automatic updates box
    //   export:FILE, import:FILE   click the button, give FILE to the file dialog, close the message
    //   ok, cancel      click the button
    // Each message box text is printed as "MESSAGE ..."; when Main returns, every value under
    // HKCU\Teltano\AgroCAD\<user> is printed as "REG name=value".
    static class Driver
    {
        static Form main;
        static Queue<string> steps;
        static string answer = "";

        [STAThread]
        static void Main()
        {
            steps = new Queue<string>((Environment.GetEnvironmentVariable("AGK_STEPS") ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
            // Two timers: a Mono timer does not tick again while its own tick waits in a dialog.
            var timer = new Timer { Interval = 200 };
            var dialogs = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                if (main == null) main = Application.OpenForms.OfType<TELA_CONFIG>().FirstOrDefault();
                if (main == null || steps.Count == 0 || Application.OpenForms.Count > 1) return;
                string step = steps.Dequeue();
                Console.WriteLine("STEP " + step);
                Run(step);
            };
            dialogs.Tick += (s, e) =>
            {
                Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != main && f.Visible);
                if (main != null && dialog != null) Answer(dialog);
            };
            timer.Start();
            dialogs.Start();
            Type program = typeof(TELA_CONFIG).Assembly.GetType("AGK_Profile.Program");
            program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);

            string user = (string)program.GetField("_user", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey("Teltano\\AgroCAD\\" + user))
                if (key != null)
                    foreach (string name in key.GetSubKeyNames().OrderBy(x => x))
                        using (RegistryKey sub = key.OpenSubKey(name))
                            Console.WriteLine("REG " + name.ToUpperInvariant() + "=" + sub.GetValue(null));
        }

        static void Run(string step)
        {
            string verb = step.Substring(0, step.IndexOf(':') < 0 ? step.Length : step.IndexOf(':'));
            string arg = step.Substring(Math.Min(step.Length, verb.Length + 1));
            string var = arg.Split('=')[0], value = arg.Contains('=') ? arg.Substring(arg.IndexOf('=') + 1) : "";
            switch (verb)
            {
                case "opt": Edit("listView1", "LOpcoes", var, 1, value, "listView1_MouseUp"); break;
                case "lay": Edit("listView2", "LLayers", var, 1, value, "listView2_MouseUp"); break;
                case "cor": answer = value; Click("listView2", "LLayers", var, 2, "OnActionClick"); break;
                case "tp": Field<CheckBox>(main, "ckbTP").Checked = arg == "1"; break;
                case "upd": Field<CheckBox>(main, "ckbUpdates").Checked = arg == "1"; break;
                case "export": answer = arg; Field<Button>(main, "btnExportar").PerformClick(); break;
                case "import": answer = arg; Field<Button>(main, "btnImportar").PerformClick(); break;
                case "ok": Field<Button>(main, "btnOk").PerformClick(); break;
                case "cancel": Field<Button>(main, "btnCancel").PerformClick(); break;
            }
        }

        // Clicks the cell of the row whose description is the one of option/layer var.
        static void Click(string list, string options, string var, int cell, string handler)
        {
            var opcao = Field<System.Collections.IList>(main, options).Cast<TELA_CONFIG.OPCAO>().First(o => o.VARIAVEL == var);
            ListView view = Field<ListView>(main, list);
            ListViewItem item = view.Items.Cast<ListViewItem>().First(i => i.Text == opcao.DESCRICAO);
            item.EnsureVisible();
            Rectangle r = item.SubItems[cell].Bounds;
            var args = new MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width / 2, r.Y + r.Height / 2, 0);
            if (handler == "OnActionClick") Invoke(handler, view, args);
            else { Invoke(list == "listView1" ? "listView1_MouseDown" : "OnActionClick", view, args); Invoke(handler, view, args); }
        }

        static void Edit(string list, string options, string var, int cell, string text, string handler)
        {
            Click(list, options, var, cell, handler);
            TextBox edit = Field<TextBox>(main, "TxtEdit");
            edit.Text = text;
            Invoke("TxtEdit_KeyUp", edit, new KeyEventArgs(Keys.Enter));
        }

        static void Answer(Form dialog)
        {
            if (dialog.GetType().Name.Contains("MessageBox"))
            {
                Console.WriteLine("MESSAGE " + dialog.Text + ": " + dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(dialog));
                dialog.DialogResult = DialogResult.OK;
                return;
            }
            ColorDialog colors = Field<ColorDialog>(main, "colorDialog1");
            if (Field<Form>(colors, "form") == dialog)
            {
                string[] rgb = answer.Split(',');
                foreach (var (box, text) in new[] { ("redTextBox", rgb[0]), ("greenTextBox", rgb[1]), ("blueTextBox", rgb[2]) })
                {
                    TextBox t = Field<TextBox>(colors, box);
                    Dialog(colors, "OnKeyPressTextBoxes", t, new KeyPressEventArgs(text[0]));
                    t.Text = text;
                }
                Field<Button>(colors, "okButton").PerformClick();
                return;
            }
            // A file dialog: the file name goes into its name box, then Open/Save.
            // Its boxes from the top: folder, file name, file type.
            All(dialog).OfType<ComboBox>().OrderBy(c => c.Top).ElementAt(1).Text = answer;
            dialog.AcceptButton.PerformClick();
        }

        // The colour dialog's own handler of a key typed in its R, G or B box (typing then changes the text).
        static void Dialog(ColorDialog colors, string handler, TextBox box, EventArgs args) =>
            typeof(ColorDialog).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(colors, new object[] { box, args });

        static IEnumerable<Control> All(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                yield return c;
                foreach (Control inner in All(c)) yield return inner;
            }
        }

        static void Invoke(string method, object sender, EventArgs args) =>
            typeof(TELA_CONFIG).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(main, new[] { sender, args });

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(o);
    }
}
