namespace MELROVAN
{
    partial class Form2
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
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dataGridLines = new System.Windows.Forms.DataGridView();
            this.button1 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.chkTheme = new System.Windows.Forms.CheckBox();
            this.button3 = new System.Windows.Forms.Button();
            this.txtSpacing = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.txtMxSlope = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.textSlopeR = new System.Windows.Forms.TextBox();
            this.proBar = new System.Windows.Forms.ProgressBar();
            this.btnExport = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            this.txtStep = new System.Windows.Forms.TextBox();
            this.btnTable = new System.Windows.Forms.Button();
            this.btnCollapseExpand = new System.Windows.Forms.Button();
            this.button4 = new System.Windows.Forms.Button();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.btnGraph = new System.Windows.Forms.Button();
            this.lblVSpacing = new System.Windows.Forms.Label();
            this.txtVSpacing = new System.Windows.Forms.TextBox();
            this.btnSalvar = new System.Windows.Forms.Button();
            this.btnCarregar = new System.Windows.Forms.Button();
            this.btnPadrao = new System.Windows.Forms.Button();
            this.grpParameters = new System.Windows.Forms.GroupBox();
            this.button5 = new System.Windows.Forms.Button();
            this.txtProgress = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridLines)).BeginInit();
            this.grpParameters.SuspendLayout();
            this.SuspendLayout();
            // 
            // dataGridLines
            // 
            this.dataGridLines.AllowUserToAddRows = false;
            this.dataGridLines.AllowUserToOrderColumns = true;
            this.dataGridLines.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.ControlDarkDark;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dataGridLines.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dataGridLines.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridLines.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dataGridLines.Location = new System.Drawing.Point(12, 191);
            this.dataGridLines.Name = "dataGridLines";
            this.dataGridLines.RowHeadersWidth = 51;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dataGridLines.RowsDefaultCellStyle = dataGridViewCellStyle2;
            this.dataGridLines.RowTemplate.Height = 24;
            this.dataGridLines.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridLines.Size = new System.Drawing.Size(1158, 397);
            this.dataGridLines.TabIndex = 0;
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.button1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button1.Location = new System.Drawing.Point(12, 106);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(278, 45);
            this.button1.TabIndex = 1;
            this.button1.Text = "Execute Analysis";
            this.button1.UseVisualStyleBackColor = false;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // button2
            // 
            this.button2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.button2.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button2.Location = new System.Drawing.Point(12, 606);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(332, 76);
            this.button2.TabIndex = 2;
            this.button2.Text = "Draw Lines of Selected Row";
            this.button2.UseVisualStyleBackColor = false;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // chkTheme
            // 
            this.chkTheme.AutoSize = true;
            this.chkTheme.Checked = true;
            this.chkTheme.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkTheme.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkTheme.Location = new System.Drawing.Point(362, 617);
            this.chkTheme.Name = "chkTheme";
            this.chkTheme.Size = new System.Drawing.Size(226, 24);
            this.chkTheme.TabIndex = 3;
            this.chkTheme.Text = "Include Thematic Mapping";
            this.chkTheme.UseVisualStyleBackColor = true;
            // 
            // button3
            // 
            this.button3.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button3.Location = new System.Drawing.Point(1011, 647);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(159, 35);
            this.button3.TabIndex = 4;
            this.button3.Text = "Exit";
            this.button3.UseVisualStyleBackColor = true;
            this.button3.Click += new System.EventHandler(this.button3_Click);
            // 
            // txtSpacing
            // 
            this.txtSpacing.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtSpacing.Location = new System.Drawing.Point(727, 34);
            this.txtSpacing.Name = "txtSpacing";
            this.txtSpacing.Size = new System.Drawing.Size(39, 27);
            this.txtSpacing.TabIndex = 5;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(583, 37);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(138, 20);
            this.label1.TabIndex = 6;
            this.label1.Text = "Line Spacing (ft):";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(556, 70);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(165, 20);
            this.label2.TabIndex = 8;
            this.label2.Text = "Maximum Slope (%):";
            // 
            // txtMxSlope
            // 
            this.txtMxSlope.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtMxSlope.Location = new System.Drawing.Point(727, 67);
            this.txtMxSlope.Name = "txtMxSlope";
            this.txtMxSlope.Size = new System.Drawing.Size(40, 27);
            this.txtMxSlope.TabIndex = 7;
            this.txtMxSlope.TextChanged += new System.EventHandler(this.txtMxSlope_TextChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(798, 37);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(150, 20);
            this.label3.TabIndex = 10;
            this.label3.Text = "Slope Ranges (%):";
            // 
            // textSlopeR
            // 
            this.textSlopeR.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.textSlopeR.Location = new System.Drawing.Point(970, 34);
            this.textSlopeR.Name = "textSlopeR";
            this.textSlopeR.Size = new System.Drawing.Size(200, 27);
            this.textSlopeR.TabIndex = 9;
            // 
            // proBar
            // 
            this.proBar.ForeColor = System.Drawing.Color.ForestGreen;
            this.proBar.Location = new System.Drawing.Point(12, 157);
            this.proBar.Name = "proBar";
            this.proBar.Size = new System.Drawing.Size(1158, 28);
            this.proBar.Step = 1;
            this.proBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.proBar.TabIndex = 11;
            this.proBar.UseWaitCursor = true;
            // 
            // btnExport
            // 
            this.btnExport.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnExport.Location = new System.Drawing.Point(681, 647);
            this.btnExport.Name = "btnExport";
            this.btnExport.Size = new System.Drawing.Size(159, 35);
            this.btnExport.TabIndex = 13;
            this.btnExport.Text = "Export to CSV...";
            this.btnExport.UseVisualStyleBackColor = true;
            this.btnExport.Click += new System.EventHandler(this.btnExport_Click);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label4.Location = new System.Drawing.Point(869, 70);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(95, 20);
            this.label4.TabIndex = 15;
            this.label4.Text = "Angle Step:";
            // 
            // txtStep
            // 
            this.txtStep.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtStep.Location = new System.Drawing.Point(970, 67);
            this.txtStep.Name = "txtStep";
            this.txtStep.Size = new System.Drawing.Size(49, 27);
            this.txtStep.TabIndex = 14;
            // 
            // btnTable
            // 
            this.btnTable.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnTable.Location = new System.Drawing.Point(846, 647);
            this.btnTable.Name = "btnTable";
            this.btnTable.Size = new System.Drawing.Size(159, 35);
            this.btnTable.TabIndex = 16;
            this.btnTable.Text = "Insert Table...";
            this.btnTable.UseVisualStyleBackColor = true;
            this.btnTable.Click += new System.EventHandler(this.btnTable_Click);
            // 
            // btnCollapseExpand
            // 
            this.btnCollapseExpand.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCollapseExpand.Location = new System.Drawing.Point(973, 114);
            this.btnCollapseExpand.Name = "btnCollapseExpand";
            this.btnCollapseExpand.Size = new System.Drawing.Size(197, 30);
            this.btnCollapseExpand.TabIndex = 17;
            this.btnCollapseExpand.Text = "Collapse / Expand Table";
            this.btnCollapseExpand.UseVisualStyleBackColor = true;
            this.btnCollapseExpand.Click += new System.EventHandler(this.btnCollapseExpand_Click);
            // 
            // button4
            // 
            this.button4.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button4.Location = new System.Drawing.Point(720, 114);
            this.button4.Name = "button4";
            this.button4.Size = new System.Drawing.Size(228, 30);
            this.button4.TabIndex = 18;
            this.button4.Text = "Mark / Unmark Selected Rows";
            this.button4.UseVisualStyleBackColor = true;
            this.button4.Click += new System.EventHandler(this.button4_Click);
            // 
            // btnGraph
            // 
            this.btnGraph.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnGraph.Location = new System.Drawing.Point(1011, 606);
            this.btnGraph.Name = "btnGraph";
            this.btnGraph.Size = new System.Drawing.Size(159, 35);
            this.btnGraph.TabIndex = 19;
            this.btnGraph.Text = "Draw Graphics...";
            this.btnGraph.UseVisualStyleBackColor = true;
            this.btnGraph.Visible = false;
            this.btnGraph.Click += new System.EventHandler(this.btnGraph_Click);
            // 
            // lblVSpacing
            // 
            this.lblVSpacing.AutoSize = true;
            this.lblVSpacing.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVSpacing.Location = new System.Drawing.Point(362, 653);
            this.lblVSpacing.Name = "lblVSpacing";
            this.lblVSpacing.Size = new System.Drawing.Size(208, 20);
            this.lblVSpacing.TabIndex = 20;
            this.lblVSpacing.Text = "Spacing between Vertices:";
            // 
            // txtVSpacing
            // 
            this.txtVSpacing.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtVSpacing.Location = new System.Drawing.Point(592, 650);
            this.txtVSpacing.Name = "txtVSpacing";
            this.txtVSpacing.Size = new System.Drawing.Size(55, 27);
            this.txtVSpacing.TabIndex = 21;
            this.txtVSpacing.Leave += new System.EventHandler(this.txtVSpacing_Leave);
            this.txtVSpacing.MouseLeave += new System.EventHandler(this.txtVSpacing_MouseLeave);
            // 
            // btnSalvar
            // 
            this.btnSalvar.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSalvar.Location = new System.Drawing.Point(20, 31);
            this.btnSalvar.Name = "btnSalvar";
            this.btnSalvar.Size = new System.Drawing.Size(159, 35);
            this.btnSalvar.TabIndex = 22;
            this.btnSalvar.Text = "Salvar...";
            this.btnSalvar.UseVisualStyleBackColor = true;
            this.btnSalvar.Click += new System.EventHandler(this.btnSalvar_Click);
            // 
            // btnCarregar
            // 
            this.btnCarregar.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCarregar.Location = new System.Drawing.Point(185, 31);
            this.btnCarregar.Name = "btnCarregar";
            this.btnCarregar.Size = new System.Drawing.Size(159, 35);
            this.btnCarregar.TabIndex = 23;
            this.btnCarregar.Text = "Carregar...";
            this.btnCarregar.UseVisualStyleBackColor = true;
            this.btnCarregar.Click += new System.EventHandler(this.btnCarregar_Click);
            // 
            // btnPadrao
            // 
            this.btnPadrao.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnPadrao.Location = new System.Drawing.Point(350, 31);
            this.btnPadrao.Name = "btnPadrao";
            this.btnPadrao.Size = new System.Drawing.Size(159, 35);
            this.btnPadrao.TabIndex = 24;
            this.btnPadrao.Text = "Tornar Padrão";
            this.btnPadrao.UseVisualStyleBackColor = true;
            this.btnPadrao.Click += new System.EventHandler(this.btnPadrao_Click);
            // 
            // grpParameters
            // 
            this.grpParameters.Controls.Add(this.btnPadrao);
            this.grpParameters.Controls.Add(this.btnSalvar);
            this.grpParameters.Controls.Add(this.btnCarregar);
            this.grpParameters.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grpParameters.Location = new System.Drawing.Point(12, 12);
            this.grpParameters.Name = "grpParameters";
            this.grpParameters.Size = new System.Drawing.Size(529, 82);
            this.grpParameters.TabIndex = 25;
            this.grpParameters.TabStop = false;
            this.grpParameters.Text = "Parâmetros";
            // 
            // button5
            // 
            this.button5.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button5.Location = new System.Drawing.Point(296, 106);
            this.button5.Name = "button5";
            this.button5.Size = new System.Drawing.Size(395, 45);
            this.button5.TabIndex = 26;
            this.button5.Text = "Selecionar Outra Superfície ou Região...";
            this.button5.UseVisualStyleBackColor = true;
            this.button5.Click += new System.EventHandler(this.button5_Click);
            // 
            // txtProgress
            // 
            this.txtProgress.AutoSize = true;
            this.txtProgress.BackColor = System.Drawing.Color.Transparent;
            this.txtProgress.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtProgress.ForeColor = System.Drawing.Color.Black;
            this.txtProgress.Location = new System.Drawing.Point(22, 162);
            this.txtProgress.Name = "txtProgress";
            this.txtProgress.Size = new System.Drawing.Size(82, 16);
            this.txtProgress.TabIndex = 12;
            this.txtProgress.Text = "Progress...";
            // 
            // Form2
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(1182, 735);
            this.ControlBox = false;
            this.Controls.Add(this.button5);
            this.Controls.Add(this.grpParameters);
            this.Controls.Add(this.txtVSpacing);
            this.Controls.Add(this.lblVSpacing);
            this.Controls.Add(this.btnGraph);
            this.Controls.Add(this.button4);
            this.Controls.Add(this.btnCollapseExpand);
            this.Controls.Add(this.btnTable);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.txtStep);
            this.Controls.Add(this.btnExport);
            this.Controls.Add(this.txtProgress);
            this.Controls.Add(this.proBar);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.textSlopeR);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.txtMxSlope);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtSpacing);
            this.Controls.Add(this.button3);
            this.Controls.Add(this.chkTheme);
            this.Controls.Add(this.button2);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.dataGridLines);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "Form2";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Straight Lines Optimization";
            this.Load += new System.EventHandler(this.Form2_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridLines)).EndInit();
            this.grpParameters.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.DataGridView dataGridLines;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.CheckBox chkTheme;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.TextBox txtSpacing;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtMxSlope;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox textSlopeR;
        private System.Windows.Forms.ProgressBar proBar;
        private System.Windows.Forms.Button btnExport;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.TextBox txtStep;
        private System.Windows.Forms.Button btnTable;
        private System.Windows.Forms.Button btnCollapseExpand;
        private System.Windows.Forms.Button button4;
        private System.Windows.Forms.SaveFileDialog saveFileDialog1;
        private System.Windows.Forms.Button btnGraph;
        private System.Windows.Forms.Label lblVSpacing;
        private System.Windows.Forms.TextBox txtVSpacing;
        private System.Windows.Forms.Button btnSalvar;
        private System.Windows.Forms.Button btnCarregar;
        private System.Windows.Forms.Button btnPadrao;
        private System.Windows.Forms.GroupBox grpParameters;
        private System.Windows.Forms.Button button5;
        private System.Windows.Forms.Label txtProgress;
    }
}
