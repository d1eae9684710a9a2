using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace JD_UI.Tests
{
    // Runs in a process of its own, in the test's working directory, with JD_UI's arguments: calls
    // its Main and, once the form is open, sets the licence check's cached result, loads the card
    // folder JD_CARD as a folder pick does (drive letter, type from the folder name, plug-in, profiles), prints the
    // tree, ticks every item and clicks Converter; when the worker is done it prints the tree again
    // (processed items coloured) and closes. Message boxes are printed and answered Yes, but for the
    // offer to open the output folder. With JD_PICK set, the folder is picked instead through the folder
    // button, answered with JD_PICK (multi-folder ticked where JD_MULTI is set); an empty tree ends there.
    static class Driver
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        [STAThread]
        static void Main()
        {
            string card = Environment.GetEnvironmentVariable("JD_CARD");
            Assembly.Load("Teltano.FieldData").GetType("Teltano.FieldData.Licensing").GetProperty("authorized", Any).SetValue(null, true);
            Form main = null;
            int idle = 0;
            var timer = new Timer { Interval = 300 };
            timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        string text = (string)f.GetType().GetField("msgbox_text", Any)?.GetValue(f);
                        Console.WriteLine("MESSAGE " + f.Text + ": " + text);
                        // "Open the folder?" after converting is declined: there is no file manager here.
                        f.DialogResult = text == "@Adapt_lbStatus_Convertidos" ? DialogResult.No : DialogResult.Yes;
                        return;
                    }
                    if (f.GetType().GetField("owner", Any)?.GetValue(f) is FolderBrowserDialog folder)
                    {
                        folder.SelectedPath = Environment.GetEnvironmentVariable("JD_PICK");
                        f.AcceptButton.PerformClick();
                        return;
                    }
                }
                if (main == null)
                {
                    main = Application.OpenForms.Cast<Form>().FirstOrDefault();
                    // Posted, so this timer keeps ticking (and answers message boxes) while the form works.
                    main?.BeginInvoke(new Action(() =>
                    {
                        try { Work(main, card); }
                        catch (Exception ex) { Console.WriteLine("ERROR " + ex); main.Close(); }
                    }));
                    return;
                }
                if (Field<object>(main, "_worker") != null)
                {
                    idle = Field<System.ComponentModel.BackgroundWorker>(main, "bgw").IsBusy ? 0 : idle + 1;
                    if (idle < 3) return;
                    timer.Stop();
                    Print(Field<TreeView>(main, "tree").Nodes, "");
                    main.Close();
                }
            };
            timer.Start();
            typeof(READADAPT).Assembly.GetType("JD_UI.Program").GetMethod("Main", Any).Invoke(null, null);
        }

        static void Work(Form main, string card)
        {
            main.GetType().GetProperty("authorized", Any).SetValue(main, true);
            var tree = Field<TreeView>(main, "tree");
            if (Environment.GetEnvironmentVariable("JD_PICK") != null)
            {
                Field<CheckBox>(main, "ckbMultiFolder").Checked = Environment.GetEnvironmentVariable("JD_MULTI") != null;
                Call(main, "btnFolder_Click", null, EventArgs.Empty);
                Console.WriteLine("PICKED " + Field<TextBox>(main, "txtCaminho").Text);
                if (tree.Nodes.Count == 0) { main.Close(); return; }
            }
            else Load(main, card);
            tree.ExpandAll();
            Print(tree.Nodes, "");
            foreach (TreeNode c in tree.Nodes) foreach (TreeNode f in c.Nodes) foreach (TreeNode t in f.Nodes) foreach (TreeNode i in t.Nodes) i.Checked = true;
            Call(main, "btnConvert_Click", null, EventArgs.Empty);
        }

        static void Load(Form main, string card)
        {
            // As the folder pick does: the parent folder gets a drive letter, the card is "<letter>:\<name>".
            var info = new System.IO.DirectoryInfo(card);
            char letter = Teltano.IO.Subst.GetAvailable();
            Teltano.IO.Subst.MapDrive(letter, info.Parent.FullName);
            main.GetType().GetField("letra2", Any).SetValue(main, letter);
            card = letter + ":\\" + info.Name;
            main.GetType().GetField("selectedFolder", Any).SetValue(main, card);
            main.GetType().GetField("FolderOK", Any).SetValue(main, true);
            var args = new object[] { card, null };
            if (!(bool)Call(main, "IsJDFolder", args)) throw new Exception("not a card folder: " + card);
            string tipo = (string)args[1];
            Console.WriteLine("TYPE " + tipo);
            main.GetType().GetField("_tipoGS", Any).SetValue(main, tipo);
            Call(main, "CarregaPlugins");
            if (tipo == "GS3_2630" | tipo == "GS2_1800" | tipo == "Command_Center")
            {
                Call(main, "PreenchePerfil", card);
            }
            Call(main, "ImportStream_Click", null, EventArgs.Empty);
        }

        static object Call(object o, string name, params object[] args) => o.GetType().GetMethod(name, Any).Invoke(o, args);

        static void Print(TreeNodeCollection nodes, string indent)
        {
            foreach (TreeNode node in nodes)
            {
                Console.WriteLine("NODE " + indent + node.Text + (node.ForeColor == System.Drawing.Color.Blue ? " [BLUE]" : node.ForeColor == System.Drawing.Color.Red ? " [RED]" : ""));
                Print(node.Nodes, indent + "  ");
            }
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, Any).GetValue(o);
    }
}
