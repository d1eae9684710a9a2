/*
 * A small dialog for a folder name. Clicking OK copies the text box into dirName and closes with
 * OK. Cancel or Esc closes with Cancel and leaves dirName empty.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Teltano.Selvatro.TAP
{
    /// <summary>
    /// Asks for the name of a new remote folder; dirName holds it after OK.
    /// </summary>
    public class NewDirectory : Form
    {
        /// <summary>
        /// Not trimmed or checked, so it may be empty even after OK.
        /// </summary>
        public string dirName = "";

        TextBox txtName = new TextBox() { Name = "txtName", Location = new Point(12, 12), Width = 260 };
        Button btnOk = new Button() { Name = "btnOk", Text = "OK", Location = new Point(116, 44), DialogResult = DialogResult.OK };
        Button btnCancel = new Button() { Name = "btnCancel", Text = "Cancelar", Location = new Point(197, 44), DialogResult = DialogResult.Cancel };

        public NewDirectory()
        {
            this.Text = "Nova pasta";
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterParent;
            this.MaximizeBox = this.MinimizeBox = this.ShowInTaskbar = false;
            this.ClientSize = new Size(285, 80);
            this.Controls.AddRange(new Control[] { txtName, btnOk, btnCancel });
            this.AcceptButton = btnOk;
            this.CancelButton = btnCancel;

            // Runs on the click, before the button's DialogResult closes the dialog, so dirName is
            // set by the time ShowDialog returns OK.
            btnOk.Click += (s, e) => dirName = txtName.Text;
        }
    }
}
