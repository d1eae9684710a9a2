using System.Diagnostics.CodeAnalysis;

namespace ShapeCleaner
{
    [SuppressMessage("StyleCop.CSharp.MaintainabilityRules", "SA1509:OpeningBracketsMustNotBePrecededByBlankLine", Justification = "Designer generated")]
    [SuppressMessage("StyleCop.CSharp.MaintainabilityRules", "SA1507:CodeMustNotContainMultipleBlankLinesInARow", Justification = "Designer generated")]
    [SuppressMessage("StyleCop.CSharp.MaintainabilityRules", "SA1512:SingleLineCommentsMustNotBeFollowedByBlankLine", Justification = "Designer generated")]
    [SuppressMessage("StyleCop.CSharp.LayoutRules", "SA1512:SingleLineCommentsMustBePrecededByBlankLine", Justification = "Designer generated")]
    [SuppressMessage("StyleCop.CSharp.MaintainabilityRules", "SA1505:OpeningBracesMustNotBeFollowedByBlankLine", Justification = "Designer generated")]
    [SuppressMessage("StyleCop.CSharp.DocumentationRules", "SA1601:PartialElementsMustBeDocumented", Justification = "Designer generated")]
    [SuppressMessage("StyleCop.CSharp.DocumentationRules", "SA1602:EnumerationItemsMustBeDocumented", Justification = "Designer generated")]
    partial class ShapeClean
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Button btnProcessa;
        private System.Windows.Forms.CheckBox ckbAtt;
        private System.Windows.Forms.Button btnSHP;
        private System.Windows.Forms.Label lbVersao;
        private System.Windows.Forms.Button btnSair;
        private System.Windows.Forms.CheckBox ckb2D;
        private System.Windows.Forms.ProgressBar pbrImport;
        private System.Windows.Forms.Button btnStop;
        private System.ComponentModel.BackgroundWorker bgw;
        private System.Windows.Forms.TextBox txtSHP;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel status;
        private System.Windows.Forms.TreeView tree;
        private System.Windows.Forms.TextBox txtMin;
        private System.Windows.Forms.GroupBox gb1;
        private System.Windows.Forms.TextBox txtMax;
        private System.Windows.Forms.Label lbMin;
        private System.Windows.Forms.Label lbMax;
        private System.Windows.Forms.Button btnLer;
        private System.Windows.Forms.GroupBox gb2;
        private System.Windows.Forms.CheckBox ckbFiltra;
        private System.Windows.Forms.ToolTip toolTip1;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ShapeClean));
            btnProcessa = new System.Windows.Forms.Button();
            ckbAtt = new System.Windows.Forms.CheckBox();
            btnSHP = new System.Windows.Forms.Button();
            lbVersao = new System.Windows.Forms.Label();
            btnSair = new System.Windows.Forms.Button();
            ckb2D = new System.Windows.Forms.CheckBox();
            pbrImport = new System.Windows.Forms.ProgressBar();
            btnStop = new System.Windows.Forms.Button();
            bgw = new System.ComponentModel.BackgroundWorker();
            txtSHP = new System.Windows.Forms.TextBox();
            statusStrip1 = new System.Windows.Forms.StatusStrip();
            status = new System.Windows.Forms.ToolStripStatusLabel();
            tree = new System.Windows.Forms.TreeView();
            txtMin = new System.Windows.Forms.TextBox();
            gb1 = new System.Windows.Forms.GroupBox();
            txtMax = new System.Windows.Forms.TextBox();
            lbMin = new System.Windows.Forms.Label();
            lbMax = new System.Windows.Forms.Label();
            btnLer = new System.Windows.Forms.Button();
            gb2 = new System.Windows.Forms.GroupBox();
            ckbFiltra = new System.Windows.Forms.CheckBox();
            toolTip1 = new System.Windows.Forms.ToolTip(components);
            statusStrip1.SuspendLayout();
            gb1.SuspendLayout();
            gb2.SuspendLayout();
            SuspendLayout();
            // 
            // btnProcessa
            // 
            btnProcessa.Enabled = false;
            btnProcessa.Location = new System.Drawing.Point(510, 330);
            btnProcessa.Name = "btnProcessa";
            btnProcessa.Size = new System.Drawing.Size(202, 42);
            btnProcessa.TabIndex = 0;
            btnProcessa.Text = "Executar limpeza";
            btnProcessa.UseVisualStyleBackColor = true;
            btnProcessa.Click += new System.EventHandler(btnExec_Click);
            // 
            // ckbAtt
            // 
            ckbAtt.AutoSize = true;
            ckbAtt.Checked = true;
            ckbAtt.CheckState = System.Windows.Forms.CheckState.Checked;
            ckbAtt.Location = new System.Drawing.Point(548, 139);
            ckbAtt.Name = "ckbAtt";
            ckbAtt.Size = new System.Drawing.Size(134, 21);
            ckbAtt.TabIndex = 1;
            ckbAtt.Text = "Manter Atributos";
            ckbAtt.UseVisualStyleBackColor = true;
            ckbAtt.CheckedChanged += new System.EventHandler(ckbAtt_CheckedChanged);
            // 
            // btnSHP
            // 
            btnSHP.Location = new System.Drawing.Point(680, 17);
            btnSHP.Name = "btnSHP";
            btnSHP.Size = new System.Drawing.Size(37, 33);
            btnSHP.TabIndex = 3;
            btnSHP.Text = "...";
            btnSHP.UseVisualStyleBackColor = true;
            btnSHP.Click += new System.EventHandler(btnSHP_Click);
            // 
            // lbVersao
            // 
            lbVersao.AutoSize = true;
            lbVersao.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.5F);
            lbVersao.Location = new System.Drawing.Point(12, 16);
            lbVersao.Name = "lbVersao";
            lbVersao.Size = new System.Drawing.Size(46, 13);
            lbVersao.TabIndex = 6;
            lbVersao.Text = "Versao: ";
            // 
            // btnSair
            // 
            btnSair.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            btnSair.Location = new System.Drawing.Point(510, 426);
            btnSair.Name = "btnSair";
            btnSair.Size = new System.Drawing.Size(202, 42);
            btnSair.TabIndex = 7;
            btnSair.Text = "Fechar";
            btnSair.UseVisualStyleBackColor = true;
            btnSair.Click += new System.EventHandler(btnSair_Click);
            // 
            // ckb2D
            // 
            ckb2D.AutoSize = true;
            ckb2D.Location = new System.Drawing.Point(548, 112);
            ckb2D.Name = "ckb2D";
            ckb2D.Size = new System.Drawing.Size(147, 21);
            ckb2D.TabIndex = 8;
            ckb2D.Text = "Converter para 2D";
            ckb2D.UseVisualStyleBackColor = true;
            // 
            // pbrImport
            // 
            pbrImport.Location = new System.Drawing.Point(0, -1);
            pbrImport.Name = "pbrImport";
            pbrImport.Size = new System.Drawing.Size(747, 10);
            pbrImport.TabIndex = 10;
            // 
            // btnStop
            // 
            btnStop.Enabled = false;
            btnStop.Location = new System.Drawing.Point(510, 378);
            btnStop.Name = "btnStop";
            btnStop.Size = new System.Drawing.Size(202, 42);
            btnStop.TabIndex = 0;
            btnStop.Text = "Interromper";
            btnStop.UseVisualStyleBackColor = true;
            btnStop.Click += new System.EventHandler(btnStop_Click);
            // 
            // bgw
            // 
            bgw.WorkerReportsProgress = true;
            bgw.WorkerSupportsCancellation = true;
            bgw.DoWork += new System.ComponentModel.DoWorkEventHandler(bgw_DoWork);
            // 
            // txtSHP
            // 
            txtSHP.Enabled = false;
            txtSHP.Location = new System.Drawing.Point(6, 23);
            txtSHP.Name = "txtSHP";
            txtSHP.Size = new System.Drawing.Size(668, 22);
            txtSHP.TabIndex = 11;
            // 
            // statusStrip1
            // 
            statusStrip1.ImageScalingSize = new System.Drawing.Size(20, 20);
            statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { status });
            statusStrip1.Location = new System.Drawing.Point(0, 479);
            statusStrip1.Name = "statusStrip1";
            statusStrip1.Size = new System.Drawing.Size(748, 26);
            statusStrip1.TabIndex = 12;
            statusStrip1.Text = "statusStrip1";
            // 
            // status
            // 
            status.Name = "status";
            status.Size = new System.Drawing.Size(151, 20);
            status.Text = "toolStripStatusLabel1";
            // 
            // tree
            // 
            tree.CheckBoxes = true;
            tree.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F);
            tree.FullRowSelect = true;
            tree.HideSelection = false;
            tree.Location = new System.Drawing.Point(13, 102);
            tree.Name = "tree";
            tree.Size = new System.Drawing.Size(462, 366);
            tree.TabIndex = 13;
            tree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(tree_AfterCheck);
            tree.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(tree_AfterSelect);
            // 
            // txtMin
            // 
            txtMin.Enabled = false;
            txtMin.Location = new System.Drawing.Point(105, 56);
            txtMin.Name = "txtMin";
            txtMin.Size = new System.Drawing.Size(84, 22);
            txtMin.TabIndex = 14;
            // 
            // gb1
            // 
            gb1.Controls.Add(txtSHP);
            gb1.Controls.Add(btnSHP);
            gb1.Location = new System.Drawing.Point(13, 36);
            gb1.Name = "gb1";
            gb1.Size = new System.Drawing.Size(723, 60);
            gb1.TabIndex = 17;
            gb1.TabStop = false;
            gb1.Text = "Arquivo shape";
            // 
            // txtMax
            // 
            txtMax.Enabled = false;
            txtMax.Location = new System.Drawing.Point(105, 83);
            txtMax.Name = "txtMax";
            txtMax.Size = new System.Drawing.Size(84, 22);
            txtMax.TabIndex = 14;
            // 
            // lbMin
            // 
            lbMin.AutoSize = true;
            lbMin.Location = new System.Drawing.Point(12, 59);
            lbMin.Name = "lbMin";
            lbMin.Size = new System.Drawing.Size(89, 17);
            lbMin.TabIndex = 18;
            lbMin.Text = "Valor Mínimo";
            // 
            // lbMax
            // 
            lbMax.AutoSize = true;
            lbMax.Location = new System.Drawing.Point(12, 88);
            lbMax.Name = "lbMax";
            lbMax.Size = new System.Drawing.Size(92, 17);
            lbMax.TabIndex = 18;
            lbMax.Text = "Valor Máximo";
            // 
            // btnLer
            // 
            btnLer.Enabled = false;
            btnLer.Location = new System.Drawing.Point(12, 23);
            btnLer.Name = "btnLer";
            btnLer.Size = new System.Drawing.Size(180, 27);
            btnLer.TabIndex = 19;
            btnLer.Text = "Ler valores";
            btnLer.UseVisualStyleBackColor = true;
            btnLer.Click += new System.EventHandler(btnLer_Click);
            // 
            // gb2
            // 
            gb2.Controls.Add(btnLer);
            gb2.Controls.Add(lbMax);
            gb2.Controls.Add(txtMin);
            gb2.Controls.Add(lbMin);
            gb2.Controls.Add(txtMax);
            gb2.Controls.Add(ckbFiltra);
            gb2.Location = new System.Drawing.Point(510, 166);
            gb2.Name = "gb2";
            gb2.Size = new System.Drawing.Size(202, 154);
            gb2.TabIndex = 20;
            gb2.TabStop = false;
            gb2.Text = "Filtrar Valores";
            // 
            // ckbFiltra
            // 
            ckbFiltra.AutoSize = true;
            ckbFiltra.Enabled = false;
            ckbFiltra.Location = new System.Drawing.Point(12, 117);
            ckbFiltra.Name = "ckbFiltra";
            ckbFiltra.Size = new System.Drawing.Size(187, 21);
            ckbFiltra.TabIndex = 1;
            ckbFiltra.Text = "Eliminar fora do intervalo";
            ckbFiltra.UseVisualStyleBackColor = true;
            // 
            // toolTip1
            // 
            toolTip1.AutomaticDelay = 250;
            toolTip1.AutoPopDelay = 5000;
            toolTip1.InitialDelay = 250;
            toolTip1.IsBalloon = true;
            toolTip1.ReshowDelay = 50;
            // 
            // ShapeClean
            // 
#pragma warning disable CS1030
            AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = btnSair;
            ClientSize = new System.Drawing.Size(748, 505);
            Controls.Add(tree);
            Controls.Add(statusStrip1);
            Controls.Add(pbrImport);
            Controls.Add(ckb2D);
            Controls.Add(btnSair);
            Controls.Add(lbVersao);
            Controls.Add(ckbAtt);
            Controls.Add(btnStop);
            Controls.Add(btnProcessa);
            Controls.Add(gb1);
            Controls.Add(gb2);
            Cursor = System.Windows.Forms.Cursors.Default;
            Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            Name = "ShapeClean";
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            Text = "Apagar objetos duplicados";
            statusStrip1.ResumeLayout(false);
            statusStrip1.PerformLayout();
            gb1.ResumeLayout(false);
            gb1.PerformLayout();
            gb2.ResumeLayout(false);
            gb2.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
#pragma warning restore CS1030
        }

        #endregion
    }
}
