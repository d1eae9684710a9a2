/*
 * Builds the about dialog in code from the entry program's file version info: a centered label and
 * an OK button. The public constructor supplies the AgroCAD name, and subclasses pass their own.
 */
using System.Diagnostics;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace AgroCAD_ABOUT
{
    /// <summary>About box of AgroCAD: the running program's name, version and copyright, and an OK button.</summary>
    public class SOBRE : Form
    {
        public SOBRE() : this("AgroCAD")
        {
        }

        /// <summary>The same box under another product's name (JalvaVik_ABOUT.SOBRE).</summary>
        protected SOBRE(string product)
        {
            // Falls back to this library's own assembly when there is no managed entry assembly.
            Assembly program = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            FileVersionInfo info = FileVersionInfo.GetVersionInfo(program.Location);
            // A blank ProductName falls back to the assembly's short name.
            string name = string.IsNullOrWhiteSpace(info.ProductName) ? program.GetName().Name : info.ProductName;

            Text = product + " - " + name;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(360, 150);

            Label label = new Label
            {
                Name = "lbInfo",
                Text = product + "\n" + name + "\n" + program.GetName().Version + "\n" + info.LegalCopyright,
                TextAlign = ContentAlignment.MiddleCenter,
                Location = new Point(12, 12),
                Size = new Size(336, 90),
            };
            // Left 142 centers the 75-pixel button in the 360-wide client: (360 - 75) / 2 = 142.5.
            Button ok = new Button { Name = "btnOK", Text = "OK", DialogResult = DialogResult.OK, Location = new Point(142, 112), Size = new Size(75, 26) };
            ok.Click += (s, e) => Close();
            Controls.Add(label);
            Controls.Add(ok);
            // Enter and Esc both press OK.
            AcceptButton = CancelButton = ok;
        }
    }
}
