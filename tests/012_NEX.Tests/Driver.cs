using System;
using System.Reflection;
using System.Windows.Forms;

namespace NEX.Tests
{
    // Runs in a process of its own with NEX's argument (the data file): calls NEX's Main, and once
    // its form is open prints the tree, ticks the nodes whose text starts with one of NEX_CHECK
    // ('|'-separated; "*" ticks "select all"), then clicks the button named in NEX_CLICK.
    static class Driver
    {
        [STAThread]
        static void Main()
        {
            string[] check = (Environment.GetEnvironmentVariable("NEX_CHECK") ?? "").Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
            string click = Environment.GetEnvironmentVariable("NEX_CLICK");
            var timer = new Timer { Interval = 300 };
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms)
                {
                    timer.Stop();
                    var tree = Field<TreeView>(form, "tree");
                    Print(tree.Nodes, "");
                    foreach (string text in check)
                    {
                        if (text == "*") Field<CheckBox>(form, "ckbSelectAll").Checked = true;
                        else Tick(tree.Nodes, text);
                    }
                    Field<Button>(form, click).PerformClick();
                    return;
                }
            };
            timer.Start();
            typeof(NEX_FORM).Assembly.GetType("NEX.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
        }

        static void Print(TreeNodeCollection nodes, string indent)
        {
            foreach (TreeNode node in nodes)
            {
                Console.WriteLine("NODE " + indent + node.Text);
                Print(node.Nodes, indent + "  ");
            }
        }

        static void Tick(TreeNodeCollection nodes, string text)
        {
            foreach (TreeNode node in nodes)
            {
                if (node.Text.StartsWith(text)) node.Checked = true;
                Tick(node.Nodes, text);
            }
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }
}
