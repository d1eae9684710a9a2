using System;
using System.Reflection;
using System.Windows.Forms;

namespace Limpeza_Perfil_AutoCAD.Tests
{
    // Runs in a process whose HOME, TMPDIR and registry point at scratch folders: opens Form1,
    // ticks the boxes named in args[1..], clicks "Executar Limpeza", answers the confirmation with
    // args[0] (Yes/No), prints each message box text and closes it.
    static class Driver
    {
        [STAThread]
        static void Main(string[] args)
        {
            var form = new Form1();
            foreach (string box in new[] { "ckbRegUser", "ckbFolderUser", "ckbRegInstall", "ckbFolderInstall" })
                Field<CheckBox>(form, box).Checked = Array.IndexOf(args, box) > 0;
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form open in Application.OpenForms)
                {
                    if (open == form) continue;
                    FieldInfo text = open.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    Console.WriteLine("MESSAGE " + open.Text + ": " + (text?.GetValue(open) ?? ""));
                    open.DialogResult = open.Text == "Atenção" ? (DialogResult)Enum.Parse(typeof(DialogResult), args[0]) : DialogResult.OK;
                    return;
                }
            };
            form.Shown += (s, e) =>
            {
                timer.Start();
                typeof(Form1).GetMethod("btnExecute_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty });
                form.Close();
            };
            Application.Run(form);
        }

        static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }
}
