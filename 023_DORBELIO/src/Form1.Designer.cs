namespace DORBELIO
{
    partial class Form1
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.barrap = new System.Windows.Forms.ProgressBar();
            this.btnCvt = new System.Windows.Forms.Button();
            this.btnSair = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // barrap
            // 
            this.barrap.Location = new System.Drawing.Point(234, 13);
            this.barrap.Name = "barrap";
            this.barrap.Size = new System.Drawing.Size(390, 33);
            this.barrap.TabIndex = 0;
            // 
            // btnCvt
            // 
            this.btnCvt.Location = new System.Drawing.Point(13, 13);
            this.btnCvt.Name = "btnCvt";
            this.btnCvt.Size = new System.Drawing.Size(202, 33);
            this.btnCvt.TabIndex = 1;
            this.btnCvt.Text = "Converter para Shapefiles";
            this.btnCvt.UseVisualStyleBackColor = true;
            this.btnCvt.Click += new System.EventHandler(this.button1_Click);
            // 
            // btnSair
            // 
            this.btnSair.Location = new System.Drawing.Point(643, 13);
            this.btnSair.Name = "btnSair";
            this.btnSair.Size = new System.Drawing.Size(101, 33);
            this.btnSair.TabIndex = 2;
            this.btnSair.Text = "Sair";
            this.btnSair.UseVisualStyleBackColor = true;
            this.btnSair.Click += new System.EventHandler(this.btnSair_Click);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(760, 63);
            this.Controls.Add(this.btnSair);
            this.Controls.Add(this.btnCvt);
            this.Controls.Add(this.barrap);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "Form1";
            this.Text = "Form1";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);

        }

        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;
        private System.Windows.Forms.ProgressBar barrap;
        private System.Windows.Forms.Button btnCvt;
        private System.Windows.Forms.Button btnSair;
    }
}
