/*
 * Modal dialog where the user pastes the code shown in the browser. OK stays disabled until the
 * trimmed text is exactly 35 characters, and clicking it stores the text in cod and closes the
 * form.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Teltano.BRIMETO.AgAPI
{
    public class CODIGO : Form
    {
        public CODIGO()
        {
            this.InitializeComponent();

            // Replaces the designer's fixed title and label with translated text.
            this.Text = AGK_Translation_Loader.I18n.TXT("@OPC_CODIGO_TITULO"); //Confirmation code
            label1.Text = AGK_Translation_Loader.I18n.TXT("@OPC_CODIGO_labe1");//Code that appeared in your browser

        }

        /// <summary>
        /// Stays empty unless OK was clicked, which is how AutenticaAsync tells a cancelled dialog
        /// apart.
        /// </summary>
        internal string cod = string.Empty;

        private void btnOK_Click(object sender, EventArgs e)
        {
            cod = txtCodigo.Text;
            this.Close();
        }

        private void txtCodigo_TextChanged(object sender, EventArgs e)
        {
            txtCodigo.Text = txtCodigo.Text.Trim();
            // Example: a 36-character paste ending in a newline trims to 35 and enables OK.
            if (txtCodigo.Text.Length != 35)
            {
                btnOK.Enabled = false;
            }
            else
            {
                btnOK.Enabled = true;
            }
        }
        #region Controles

        private IContainer components;
        private TextBox txtCodigo;
        private Button btnOK;
        private Label label1;

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.components != null)
                {
                    this.components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.txtCodigo = new System.Windows.Forms.TextBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // txtCodigo
            // 
            this.txtCodigo.Location = new System.Drawing.Point(57, 44);
            this.txtCodigo.MaxLength = 43;
            this.txtCodigo.Multiline = true;
            this.txtCodigo.Name = "txtCodigo";
            this.txtCodigo.Size = new System.Drawing.Size(180, 63);
            this.txtCodigo.TabIndex = 0;
            this.txtCodigo.TextChanged += new System.EventHandler(this.txtCodigo_TextChanged);
            // 
            // btnOK
            // 
            this.btnOK.Enabled = false;
            this.btnOK.Location = new System.Drawing.Point(57, 127);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(180, 23);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(13, 13);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(266, 17);
            this.label1.TabIndex = 2;
            this.label1.Text = "Código que apareceu em seu navegador";
            // 
            // CODIGO
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(295, 171);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.txtCodigo);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CODIGO";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Código Confirmação";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion Controles

    }
}
