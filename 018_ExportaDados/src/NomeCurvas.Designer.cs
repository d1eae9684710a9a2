namespace ExportaDados
{
    partial class NomeCurvas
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

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NomeCurvas));
            this.dataGridView = new System.Windows.Forms.DataGridView();
            this.CLIENTE = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.FAZENDA = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.TALHAO = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.CURVA = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.GLEBA = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.NOVACURVA = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.NOVAGLEBA = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.btnRenomear = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView)).BeginInit();
            this.SuspendLayout();
            // 
            // dataGridView
            // 
            this.dataGridView.AllowUserToAddRows = false;
            this.dataGridView.AllowUserToDeleteRows = false;
            this.dataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.CLIENTE,
            this.FAZENDA,
            this.TALHAO,
            this.CURVA,
            this.GLEBA,
            this.NOVACURVA,
            this.NOVAGLEBA});
            this.dataGridView.Location = new System.Drawing.Point(12, 12);
            this.dataGridView.Name = "dataGridView";
            this.dataGridView.RowTemplate.Height = 24;
            this.dataGridView.Size = new System.Drawing.Size(905, 546);
            this.dataGridView.TabIndex = 1;
            this.dataGridView.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(this.dataGridView_CellFormatting);
            // 
            // CLIENTE
            // 
            this.CLIENTE.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.CLIENTE.DefaultCellStyle = dataGridViewCellStyle1;
            this.CLIENTE.HeaderText = "CLIENTE";
            this.CLIENTE.Name = "CLIENTE";
            this.CLIENTE.ReadOnly = true;
            this.CLIENTE.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.CLIENTE.Width = 71;
            // 
            // FAZENDA
            // 
            this.FAZENDA.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.FAZENDA.DefaultCellStyle = dataGridViewCellStyle2;
            this.FAZENDA.HeaderText = "FAZENDA";
            this.FAZENDA.Name = "FAZENDA";
            this.FAZENDA.ReadOnly = true;
            this.FAZENDA.Width = 101;
            // 
            // TALHAO
            // 
            this.TALHAO.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.TALHAO.DefaultCellStyle = dataGridViewCellStyle3;
            this.TALHAO.HeaderText = "TALHAO";
            this.TALHAO.Name = "TALHAO";
            this.TALHAO.ReadOnly = true;
            this.TALHAO.Width = 93;
            // 
            // CURVA
            // 
            this.CURVA.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.CURVA.DefaultCellStyle = dataGridViewCellStyle4;
            this.CURVA.HeaderText = "CURVA";
            this.CURVA.Name = "CURVA";
            this.CURVA.ReadOnly = true;
            this.CURVA.Width = 84;
            // 
            // GLEBA
            // 
            this.GLEBA.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.GLEBA.DefaultCellStyle = dataGridViewCellStyle5;
            this.GLEBA.HeaderText = "GLEBA";
            this.GLEBA.Name = "GLEBA";
            this.GLEBA.ReadOnly = true;
            this.GLEBA.Width = 83;
            // 
            // NOVACURVA
            // 
            this.NOVACURVA.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            this.NOVACURVA.HeaderText = "Nova Curva";
            this.NOVACURVA.MaxInputLength = 20;
            this.NOVACURVA.Name = "NOVACURVA";
            this.NOVACURVA.Width = 111;
            // 
            // NOVAGLEBA
            // 
            this.NOVAGLEBA.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle6.NullValue = null;
            this.NOVAGLEBA.DefaultCellStyle = dataGridViewCellStyle6;
            this.NOVAGLEBA.HeaderText = "Nova Gleba";
            this.NOVAGLEBA.MaxInputLength = 2;
            this.NOVAGLEBA.Name = "NOVAGLEBA";
            this.NOVAGLEBA.Width = 112;
            // 
            // btnRenomear
            // 
            this.btnRenomear.Location = new System.Drawing.Point(325, 567);
            this.btnRenomear.Name = "btnRenomear";
            this.btnRenomear.Size = new System.Drawing.Size(110, 25);
            this.btnRenomear.TabIndex = 2;
            this.btnRenomear.Text = "Renomear";
            this.btnRenomear.UseVisualStyleBackColor = true;
            this.btnRenomear.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(469, 567);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(110, 25);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "Cancelar";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // NomeCurvas
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(929, 605);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnRenomear);
            this.Controls.Add(this.dataGridView);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "NomeCurvas";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "NomeCurvas";
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.DataGridView dataGridView;
        private System.Windows.Forms.Button btnRenomear;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.DataGridViewTextBoxColumn CLIENTE;
        private System.Windows.Forms.DataGridViewTextBoxColumn FAZENDA;
        private System.Windows.Forms.DataGridViewTextBoxColumn TALHAO;
        private System.Windows.Forms.DataGridViewTextBoxColumn CURVA;
        private System.Windows.Forms.DataGridViewTextBoxColumn GLEBA;
        private System.Windows.Forms.DataGridViewTextBoxColumn NOVACURVA;
        private System.Windows.Forms.DataGridViewTextBoxColumn NOVAGLEBA;
    }
}
