using System;
using System.Linq;
using System.Windows.Forms;

namespace SeedingCleaner.Tests
{
    // Runs Utils.ChecaLogin(product) in a process of its own, as the program would at its start: a refused
    // login shows its message (answered here with OK, its title printed) and ends the process with code 1.
    static class Driver
    {
        [STAThread]
        static void Main(string[] args)
        {
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().ToList())
                {
                    Console.WriteLine("MESSAGE " + box.Text);
                    box.BeginInvoke(new Action(box.AcceptButton != null ? (Action)box.AcceptButton.PerformClick : box.Close));
                }
            };
            timer.Start();
            SeedingCleanerTests.Utils.GetMethod("ChecaLogin").Invoke(null, new object[] { args.Length > 0 ? args[0] : "" });
            Console.WriteLine("LOGGED IN");
        }
    }
}
