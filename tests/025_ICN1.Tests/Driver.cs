using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using CNHVoyager2;

namespace ICN1.Tests
{
    // Runs in a process of its own, in the test's working directory, with ICN1's arguments: calls its Main
    // and, once the form is open, works it. CNH_MODE=read: sets the form's cached CNH-IMP result (and
    // FIELDDATA's), opens the card CNH_CARD as InstanciaCartao does after its file dialog, analyses it, prints
    // the trees, ticks everything (joined lines and coverages too) and clicks Import. CNH_MODE=unlicensed: the
    // same without the licence. Message boxes are printed and answered.
    static class Driver
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        [STAThread]
        static void Main()
        {
            string mode = Environment.GetEnvironmentVariable("CNH_MODE");
            string card = Environment.GetEnvironmentVariable("CNH_CARD");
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
                if (main == null)
                {
                    main = Application.OpenForms.Cast<Form>().FirstOrDefault();
                    main?.BeginInvoke(new Action(() =>
                    {
                        try { Work(main, mode, card); }
                        catch (Exception ex) { Console.WriteLine("ERROR " + ex); main.Close(); }
                    }));
                }
            };
            timer.Start();
            typeof(LEITURA).Assembly.GetType("ICN1.Program").GetMethod("Main", Any).Invoke(null, null);
            Console.WriteLine("EXIT");
        }

        static void Work(Form main, string mode, string card)
        {
            Console.WriteLine("FORM " + main.GetType().Name);
            if (mode == "write")
            {
                Field<TextBox>(main, "txtPasta").Text = card;
                Console.WriteLine("WRITTEN " + Call(main, "Grava"));
                main.Close();
                return;
            }
            if (mode == "read")
            {
                main.GetType().GetProperty("authorized", Any).SetValue(main, true);
                Assembly.Load("Teltano.FieldData").GetType("Teltano.FieldData.Licensing").GetProperty("authorized", Any).SetValue(null, true);
            }
            CNHV2ClassFactory.CreateInstanceLic("", out ICNHV2Card m_Card);
            m_Card.OpenCard(card);
            main.GetType().GetField("m_Card", Any).SetValue(main, m_Card);
            main.GetType().GetField("nomeDir", Any).SetValue(main, System.IO.Path.GetFileNameWithoutExtension(card));
            Call(main, "btnAnalisar_Click", null, EventArgs.Empty);
            Print(Field<TreeView>(main, "treeLines").Nodes, "LINES ");
            Print(Field<TreeView>(main, "treeTasks").Nodes, "TASKS ");
            Field<CheckBox>(main, "chkAllLines").Checked = true;
            Field<CheckBox>(main, "chkAllTasks").Checked = true;
            Field<CheckBox>(main, "ckbLinesSHP").Checked = true;
            Field<CheckBox>(main, "ckbCoverages").Checked = true;
            Call(main, "btnImport_Click", null, EventArgs.Empty);
            if (mode != "read")
                main.Close();
        }

        static object Call(object o, string name, params object[] args) => o.GetType().GetMethod(name, Any).Invoke(o, args);

        static void Print(TreeNodeCollection nodes, string indent)
        {
            foreach (TreeNode node in nodes)
            {
                Console.WriteLine("NODE " + indent + node.Text);
                Print(node.Nodes, indent + "  ");
            }
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, Any).GetValue(o);
    }
}
