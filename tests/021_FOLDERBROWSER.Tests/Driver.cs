using System;
using System.Reflection;
using System.Windows.Forms;

namespace FOLDER_BROWSER.Tests
{
    // Runs in a process of its own, with the program's arguments: calls FOLDER_BROWSER's Main (which
    // reads them from the command line) and answers the file dialog it opens with the button named
    // in FB_ANSWER (Accept or Cancel), after typing FB_NAME into its file name box when given.
    static class Driver
    {
        [STAThread]
        static void Main()
        {
            string answer = Environment.GetEnvironmentVariable("FB_ANSWER");
            string name = Environment.GetEnvironmentVariable("FB_NAME");
            var timer = new Timer { Interval = 300 };
            timer.Tick += (s, e) =>
            {
                foreach (Form open in Application.OpenForms)
                {
                    Console.WriteLine("DIALOG " + open.Text);
                    if (!string.IsNullOrEmpty(name)) Find(open, "@FolderBrowse").Text = name;
                    (answer == "Accept" ? open.AcceptButton : open.CancelButton).PerformClick();
                    return;
                }
            };
            timer.Start();
            typeof(FolderBrowser).Assembly.GetType("FOLDER_BROWSER.Program")
                .GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
        }

        // The file name box: the control that holds the name the program preset.
        static Control Find(Control parent, string text)
        {
            foreach (Control c in parent.Controls)
            {
                if (c is ComboBox && c.Text == text) return c;
                Control inner = Find(c, text);
                if (inner != null) return inner;
            }
            return null;
        }
    }
}
