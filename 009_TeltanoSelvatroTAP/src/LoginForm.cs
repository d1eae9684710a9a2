/*
 * A fixed login dialog built in code that pre-fills the saved user name. OK tries an SFTP
 * connection to Program.TAPHost and Program.TAPPort with the typed name and password. Only a
 * successful connection saves both and closes the dialog with OK. A failure shows the exception
 * message and leaves the dialog open, and Cancel closes it without connecting.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Teltano.Selvatro.TAP
{
    /// <summary>
    /// Asks for the display's login, connects SFTP.sftpClient with it and, once connected, saves it
    /// for the next silent connection.
    /// </summary>
    public class LoginForm : Form
    {
        TextBox txtUser = new TextBox() { Name = "txtUser", Location = new Point(90, 12), Width = 180 };
        TextBox txtPassword = new TextBox() { Name = "txtPassword", Location = new Point(90, 42), Width = 180, UseSystemPasswordChar = true };
        /// <summary>
        /// Unlike Cancel, this button has no DialogResult, so the dialog stays open until
        /// btnOk_Click sets one after connecting.
        /// </summary>
        Button btnOk = new Button() { Name = "btnOk", Text = "OK", Location = new Point(114, 76) };
        Button btnCancel = new Button() { Name = "btnCancel", Text = "Cancelar", Location = new Point(195, 76), DialogResult = DialogResult.Cancel };

        public LoginForm()
        {
            this.Text = "Login";
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterParent;
            this.MaximizeBox = this.MinimizeBox = this.ShowInTaskbar = false;
            this.ClientSize = new Size(285, 112);
            this.Controls.Add(new Label() { Text = "Usuário", Location = new Point(12, 15), AutoSize = true });
            this.Controls.Add(new Label() { Text = "Senha", Location = new Point(12, 45), AutoSize = true });
            this.Controls.AddRange(new Control[] { txtUser, txtPassword, btnOk, btnCancel });
            this.AcceptButton = btnOk;
            this.CancelButton = btnCancel;

            // Only the user is filled in; an unsaved user reads as an empty string, and the
            // password box always starts empty.
            string user = Utils.Credencial_Ler().user;
            txtUser.Text = user;

            btnOk.Click += btnOk_Click;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            try
            {
                this.Cursor = Cursors.WaitCursor;

                // The SFTP constructor registers the new instance as SFTP.sftpClient, so the next
                // line connects this one; a failed attempt still replaces the shared session.
                SFTP sftp = new SFTP(Program.TAPHost, Program.TAPPort, txtUser.Text, txtPassword.Text);
                SFTP.sftpClient.Connect();

                Utils.Credencial_Salvar(txtUser.Text, txtPassword.Text);
                this.DialogResult = DialogResult.OK;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                this.Cursor = Cursors.Default;
            }
        }
    }
}
