namespace AGK_ISOXML
{
    partial class EXPORT
    {
        /// <summary>
        /// Variável de designer necessária.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Limpar os recursos que estão sendo usados.
        /// </summary>
        /// <param name="disposing">true se for necessário descartar os recursos gerenciados; caso contrário, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Código gerado pelo Windows Form Designer

        /// <summary>
        /// Método necessário para suporte ao Designer - não modifique 
        /// o conteúdo deste método com o editor de código.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EXPORT));
            this.btnExportar = new System.Windows.Forms.Button();
            this.lbVersao = new System.Windows.Forms.Label();
            this.ckbSegmenta = new System.Windows.Forms.CheckBox();
            this.btnSair = new System.Windows.Forms.Button();
            this.gbFolder = new System.Windows.Forms.GroupBox();
            this.btnFolder = new System.Windows.Forms.Button();
            this.txtCaminho = new System.Windows.Forms.TextBox();
            this.gbFolder.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnExportar
            // 
            this.btnExportar.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left;
            this.btnExportar.AutoSize = true;
            this.btnExportar.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnExportar.Enabled = false;
            this.btnExportar.Location = new System.Drawing.Point(175, 125);
            this.btnExportar.Name = "btnExportar";
            this.btnExportar.Size = new System.Drawing.Size(180, 38);
            this.btnExportar.TabIndex = 2;
            this.btnExportar.Text = "btnExportar";
            this.btnExportar.UseVisualStyleBackColor = true;
            this.btnExportar.Click += new System.EventHandler(this.btnExport_Click);
            // 
            // lbVersao
            // 
            this.lbVersao.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lbVersao.AutoSize = true;
            this.lbVersao.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.5F);
            this.lbVersao.Location = new System.Drawing.Point(12, 154);
            this.lbVersao.Name = "lbVersao";
            this.lbVersao.Size = new System.Drawing.Size(48, 13);
            this.lbVersao.TabIndex = 3;
            this.lbVersao.Text = "lbVersao";
            // 
            // ckbSegmenta
            // 
            this.ckbSegmenta.AutoSize = true;
            this.ckbSegmenta.Location = new System.Drawing.Point(21, 91);
            this.ckbSegmenta.Name = "ckbSegmenta";
            this.ckbSegmenta.Size = new System.Drawing.Size(116, 21);
            this.ckbSegmenta.TabIndex = 4;
            this.ckbSegmenta.Text = "ckbSegmenta";
            this.ckbSegmenta.UseVisualStyleBackColor = true;
            // 
            // btnSair
            // 
            this.btnSair.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left;
            this.btnSair.AutoSize = true;
            this.btnSair.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnSair.Location = new System.Drawing.Point(368, 125);
            this.btnSair.Name = "btnSair";
            this.btnSair.Size = new System.Drawing.Size(180, 38);
            this.btnSair.TabIndex = 5;
            this.btnSair.Text = "btnSair";
            this.btnSair.UseVisualStyleBackColor = true;
            this.btnSair.Click += new System.EventHandler(this.btnSair_Click);
            // 
            // gbFolder
            // 
            this.gbFolder.AutoSize = true;
            this.gbFolder.Controls.Add(this.btnFolder);
            this.gbFolder.Controls.Add(this.txtCaminho);
            this.gbFolder.Location = new System.Drawing.Point(15, 12);
            this.gbFolder.Name = "gbFolder";
            this.gbFolder.Size = new System.Drawing.Size(693, 73);
            this.gbFolder.TabIndex = 7;
            this.gbFolder.TabStop = false;
            this.gbFolder.Text = "gbFolder";
            // 
            // btnFolder
            // 
            this.btnFolder.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFolder.AutoSize = true;
            this.btnFolder.Location = new System.Drawing.Point(644, 25);
            this.btnFolder.Name = "btnFolder";
            this.btnFolder.Size = new System.Drawing.Size(35, 27);
            this.btnFolder.TabIndex = 1;
            this.btnFolder.Text = "...";
            this.btnFolder.UseVisualStyleBackColor = true;
            this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
            // 
            // txtCaminho
            // 
            this.txtCaminho.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtCaminho.Enabled = false;
            this.txtCaminho.Location = new System.Drawing.Point(6, 26);
            this.txtCaminho.Name = "txtCaminho";
            this.txtCaminho.Size = new System.Drawing.Size(632, 22);
            this.txtCaminho.TabIndex = 0;
            // 
            // EXPORT
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(120F, 120F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(728, 176);
            this.Controls.Add(this.gbFolder);
            this.Controls.Add(this.btnSair);
            this.Controls.Add(this.ckbSegmenta);
            this.Controls.Add(this.lbVersao);
            this.Controls.Add(this.btnExportar);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EXPORT";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "EXPORT";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.EXPORT_FormClosing);
            this.gbFolder.ResumeLayout(false);
            this.gbFolder.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btnExportar;
        private System.Windows.Forms.Label lbVersao;
        private System.Windows.Forms.CheckBox ckbSegmenta;
        private System.Windows.Forms.Button btnSair;
        private System.Windows.Forms.GroupBox gbFolder;
        private System.Windows.Forms.Button btnFolder;
        private System.Windows.Forms.TextBox txtCaminho;
    }
}
