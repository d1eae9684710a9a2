using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace ImportaDados.Tests
{
    // Runs in a process of its own (MONO_IOMAP=all, in the test's working directory): calls ImportaDados' Main, which
    // reads its arguments ("/R") from the command line, and works the form as a user does, a step each time the
    // worker is idle. Message boxes are printed and answered Yes/OK; the folder dialog is answered with the card.
    //   K_TYPE (Guidance, SWM, CTL, ABLine, ABCurve) is checked; the card folder K_CARD (…\GS3_2630) is typed, or with
    //   K_OPEN=1 chosen through Abrir; the profile ending K_PROFILE is picked from the drop-down; every listed item is
    //   moved over. K_STOP=lists moves the first back and stops; K_STOP=apps clicks Aplicações, prints
    //   the tree and stops; otherwise K_GEOM (Linha, Ponto) and the position source K_SOURCE (GS, Trator, Imp), where
    //   set, are checked and Importar clicked. With K_SOURCE, a run still open afterwards prints the source offered
    //   for the retry and clicks Importar again.
    static class Driver
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
        static string Env(string name) => Environment.GetEnvironmentVariable(name) ?? "";

        [STAThread]
        static void Main()
        {
            Form main = null;
            int step = 0, idle = 0;
            var timer = new Timer { Interval = 300 };
            timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        Console.WriteLine("MESSAGE " + f.Text + ": " + f.GetType().GetField("msgbox_text", Any)?.GetValue(f));
                        f.DialogResult = f.Controls.OfType<Button>().Any(b => b.DialogResult == DialogResult.Yes) ? DialogResult.Yes : DialogResult.OK;
                        return;
                    }
                    if (f.GetType().Name == "DialogForm")
                    {
                        // Mono's folder dialog is a form of the dialog object (its owner).
                        var dialog = (FolderBrowserDialog)f.GetType().GetField("owner", Any).GetValue(f);
                        Console.WriteLine("FOLDER " + dialog.Description);
                        typeof(FolderBrowserDialog).GetField("selectedPath", Any).SetValue(dialog, Env("K_CARD"));
                        f.DialogResult = DialogResult.OK;
                        return;
                    }
                }
                main = main ?? Application.OpenForms.Cast<Form>().FirstOrDefault();
                if (main == null) return;
                idle = Field<BackgroundWorker>(main, "bgw").IsBusy ? 0 : idle + 1;
                if (idle < 2) return;
                idle = 0;
                Step(main, step++);
            };
            timer.Start();
            typeof(Form1).Assembly.EntryPoint.Invoke(null, null);
            Console.WriteLine("END");
        }

        static void Step(Form main, int step)
        {
            ListBox from = Field<ListBox>(main, "lsbDisponiveis"), to = Field<ListBox>(main, "lsbPexportar");
            if (step == 0)
            {
                Field<RadioButton>(main, "rdbGS3").Checked = true;
                Field<RadioButton>(main, "rdb" + Env("K_TYPE")).Checked = true;
                if (Env("K_OPEN") == "1") main.BeginInvoke(new Action(() => Click(main, "btnAbrir")));
                else Field<TextBox>(main, "txtCaminho").Text = Env("K_CARD");
            }
            else if (step == 1)
            {
                ComboBox perfil = Field<ComboBox>(main, "cbxPerfil");
                perfil.Enabled = true;
                Call(main, "cbxPerfil_DropDown", null, EventArgs.Empty);
                Console.WriteLine("PROFILES " + string.Join(", ", perfil.Items.Cast<object>()));
                perfil.SelectedIndex = perfil.Items.Cast<object>().ToList().FindIndex(p => p.ToString().EndsWith(Env("K_PROFILE")));
            }
            else if (step == 2)
            {
                Console.WriteLine("ITEMS " + string.Join(" | ", from.Items.Cast<object>()));
                // One at a time: Mono's list box keeps the indices of the other selected items where one is removed.
                for (int n = from.Items.Count; n > 0; n--)
                {
                    from.SetSelected(0, true);
                    Click(main, "btnDireita");
                }
                if (Env("K_STOP") == "lists")
                {
                    to.SetSelected(0, true);
                    Click(main, "btnEsquerda");
                    Console.WriteLine("AVAILABLE " + string.Join(" | ", from.Items.Cast<object>()));
                    Console.WriteLine("CHOSEN " + string.Join(" | ", to.Items.Cast<object>()));
                    main.Close();
                }
                else if (Env("K_STOP") == "apps")
                {
                    Click(main, "btnAplicacoes");
                    foreach (TreeNode node in Field<TreeView>(main, "treeViewChem").Nodes)
                        Console.WriteLine("NODE " + node.Text + " > " + string.Join(", ", node.Nodes.Cast<TreeNode>().Select(n => n.Text)));
                    main.Close();
                }
                else
                {
                    Field<RadioButton>(main, "rdb" + Env("K_GEOM")).Checked = true;
                    if (Env("K_SOURCE") != "") Field<RadioButton>(main, "rdb" + Env("K_SOURCE")).Checked = true;
                    Click(main, "btnImport");
                }
            }
            else if (step == 3 && Env("K_SOURCE") != "")
            {
                Console.WriteLine("RETRY " + string.Join(",", new[] { "rdbGS", "rdbTrator", "rdbImp" }.Where(r => Field<RadioButton>(main, r).Checked)));
                Click(main, "btnImport");
            }
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, Any).GetValue(o);
        static object Call(object o, string name, params object[] args) => o.GetType().GetMethod(name, Any).Invoke(o, args);
        static void Click(Form f, string button) => Call(f, button + "_Click", Field<Button>(f, button), EventArgs.Empty);
    }
}
