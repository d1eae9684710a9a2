namespace ICN1
{

    partial class LEITURA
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
        /// Método necessário para suporte do Designer - não modifique 
        /// o conteúdo deste método com o editor de código.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LEITURA));
            this.btnImport = new System.Windows.Forms.Button();
            this.barraP = new System.Windows.Forms.ProgressBar();
            this.label1 = new System.Windows.Forms.Label();
            this.geral = new System.Windows.Forms.ProgressBar();
            this.label2 = new System.Windows.Forms.Label();
            this.btnCloseL = new System.Windows.Forms.Button();
            this.txtVersao = new System.Windows.Forms.Label();
            this.treeTasks = new System.Windows.Forms.TreeView();
            this.treeLines = new System.Windows.Forms.TreeView();
            this.chkAllLines = new System.Windows.Forms.CheckBox();
            this.chkAllTasks = new System.Windows.Forms.CheckBox();
            this.lbLinhas = new System.Windows.Forms.Label();
            this.lbTasks = new System.Windows.Forms.Label();
            this.btnVY1 = new System.Windows.Forms.Button();
            this.btnAnalisar = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.btnDisplays = new System.Windows.Forms.Button();
            this.btnConvert = new System.Windows.Forms.Button();
            this.gb2 = new System.Windows.Forms.GroupBox();
            this.txt100 = new System.Windows.Forms.Label();
            this.txt90 = new System.Windows.Forms.Label();
            this.txt80 = new System.Windows.Forms.Label();
            this.txt70 = new System.Windows.Forms.Label();
            this.txt60 = new System.Windows.Forms.Label();
            this.txt50 = new System.Windows.Forms.Label();
            this.txt40 = new System.Windows.Forms.Label();
            this.txt30 = new System.Windows.Forms.Label();
            this.txt20 = new System.Windows.Forms.Label();
            this.txt10 = new System.Windows.Forms.Label();
            this.trackBar = new System.Windows.Forms.TrackBar();
            this.gb0 = new System.Windows.Forms.GroupBox();
            this.txtDistLiga = new System.Windows.Forms.TextBox();
            this.lbDistLiga = new System.Windows.Forms.Label();
            this.ckbLinesSHP = new System.Windows.Forms.CheckBox();
            this.ckbAtt = new System.Windows.Forms.CheckBox();
            this.ckbWorkStatus = new System.Windows.Forms.CheckBox();
            this.ckbCoverages = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.gb2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar)).BeginInit();
            this.gb0.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnImport
            // 
            resources.ApplyResources(this.btnImport, "btnImport");
            this.btnImport.Name = "btnImport";
            this.btnImport.UseVisualStyleBackColor = true;
            this.btnImport.Click += new System.EventHandler(this.btnImport_Click);
            // 
            // barraP
            // 
            resources.ApplyResources(this.barraP, "barraP");
            this.barraP.Name = "barraP";
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // geral
            // 
            resources.ApplyResources(this.geral, "geral");
            this.geral.Name = "geral";
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // btnCloseL
            // 
            resources.ApplyResources(this.btnCloseL, "btnCloseL");
            this.btnCloseL.Name = "btnCloseL";
            this.btnCloseL.UseVisualStyleBackColor = true;
            this.btnCloseL.Click += new System.EventHandler(this.btnCloseL_Click);
            // 
            // txtVersao
            // 
            resources.ApplyResources(this.txtVersao, "txtVersao");
            this.txtVersao.Name = "txtVersao";
            // 
            // treeTasks
            // 
            resources.ApplyResources(this.treeTasks, "treeTasks");
            this.treeTasks.CheckBoxes = true;
            this.treeTasks.Name = "treeTasks";
            this.treeTasks.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterCheck);
            // 
            // treeLines
            // 
            resources.ApplyResources(this.treeLines, "treeLines");
            this.treeLines.CheckBoxes = true;
            this.treeLines.Name = "treeLines";
            this.treeLines.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterCheck);
            // 
            // chkAllLines
            // 
            resources.ApplyResources(this.chkAllLines, "chkAllLines");
            this.chkAllLines.Name = "chkAllLines";
            this.chkAllLines.UseVisualStyleBackColor = true;
            this.chkAllLines.CheckedChanged += new System.EventHandler(this.chkAllLines_CheckedChanged);
            // 
            // chkAllTasks
            // 
            resources.ApplyResources(this.chkAllTasks, "chkAllTasks");
            this.chkAllTasks.Name = "chkAllTasks";
            this.chkAllTasks.UseVisualStyleBackColor = true;
            this.chkAllTasks.CheckedChanged += new System.EventHandler(this.chkAllTasks_CheckedChanged);
            // 
            // lbLinhas
            // 
            resources.ApplyResources(this.lbLinhas, "lbLinhas");
            this.lbLinhas.Name = "lbLinhas";
            // 
            // lbTasks
            // 
            resources.ApplyResources(this.lbTasks, "lbTasks");
            this.lbTasks.Name = "lbTasks";
            // 
            // btnVY1
            // 
            resources.ApplyResources(this.btnVY1, "btnVY1");
            this.btnVY1.Name = "btnVY1";
            this.btnVY1.UseVisualStyleBackColor = true;
            this.btnVY1.Click += new System.EventHandler(this.btnVY1_Click);
            // 
            // btnAnalisar
            // 
            resources.ApplyResources(this.btnAnalisar, "btnAnalisar");
            this.btnAnalisar.Name = "btnAnalisar";
            this.btnAnalisar.UseVisualStyleBackColor = true;
            this.btnAnalisar.Click += new System.EventHandler(this.btnAnalisar_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::ICN1.Properties.Resources.CNH_Industrial_svg;
            resources.ApplyResources(this.pictureBox1, "pictureBox1");
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.TabStop = false;
            // 
            // btnDisplays
            // 
            resources.ApplyResources(this.btnDisplays, "btnDisplays");
            this.btnDisplays.BackColor = System.Drawing.SystemColors.Info;
            this.btnDisplays.Name = "btnDisplays";
            this.btnDisplays.UseVisualStyleBackColor = false;
            this.btnDisplays.Click += new System.EventHandler(this.btnDisplays_L_Click);
            // 
            // btnConvert
            // 
            resources.ApplyResources(this.btnConvert, "btnConvert");
            this.btnConvert.Name = "btnConvert";
            this.btnConvert.UseVisualStyleBackColor = true;
            this.btnConvert.Click += new System.EventHandler(this.btnConvert_Click);
            // 
            // gb2
            // 
            this.gb2.Controls.Add(this.txt100);
            this.gb2.Controls.Add(this.txt90);
            this.gb2.Controls.Add(this.txt80);
            this.gb2.Controls.Add(this.txt70);
            this.gb2.Controls.Add(this.txt60);
            this.gb2.Controls.Add(this.txt50);
            this.gb2.Controls.Add(this.txt40);
            this.gb2.Controls.Add(this.txt30);
            this.gb2.Controls.Add(this.txt20);
            this.gb2.Controls.Add(this.txt10);
            this.gb2.Controls.Add(this.trackBar);
            resources.ApplyResources(this.gb2, "gb2");
            this.gb2.Name = "gb2";
            this.gb2.TabStop = false;
            // 
            // txt100
            // 
            resources.ApplyResources(this.txt100, "txt100");
            this.txt100.Name = "txt100";
            // 
            // txt90
            // 
            resources.ApplyResources(this.txt90, "txt90");
            this.txt90.Name = "txt90";
            // 
            // txt80
            // 
            resources.ApplyResources(this.txt80, "txt80");
            this.txt80.Name = "txt80";
            // 
            // txt70
            // 
            resources.ApplyResources(this.txt70, "txt70");
            this.txt70.Name = "txt70";
            // 
            // txt60
            // 
            resources.ApplyResources(this.txt60, "txt60");
            this.txt60.Name = "txt60";
            // 
            // txt50
            // 
            resources.ApplyResources(this.txt50, "txt50");
            this.txt50.Name = "txt50";
            // 
            // txt40
            // 
            resources.ApplyResources(this.txt40, "txt40");
            this.txt40.Name = "txt40";
            // 
            // txt30
            // 
            resources.ApplyResources(this.txt30, "txt30");
            this.txt30.Name = "txt30";
            // 
            // txt20
            // 
            resources.ApplyResources(this.txt20, "txt20");
            this.txt20.Name = "txt20";
            // 
            // txt10
            // 
            resources.ApplyResources(this.txt10, "txt10");
            this.txt10.Name = "txt10";
            // 
            // trackBar
            // 
            this.trackBar.LargeChange = 1;
            resources.ApplyResources(this.trackBar, "trackBar");
            this.trackBar.Maximum = 9;
            this.trackBar.Name = "trackBar";
            this.trackBar.ValueChanged += new System.EventHandler(this.trackBar_ValueChanged);
            // 
            // gb0
            // 
            this.gb0.Controls.Add(this.ckbCoverages);
            this.gb0.Controls.Add(this.txtDistLiga);
            this.gb0.Controls.Add(this.lbDistLiga);
            this.gb0.Controls.Add(this.ckbLinesSHP);
            this.gb0.Controls.Add(this.ckbAtt);
            this.gb0.Controls.Add(this.ckbWorkStatus);
            resources.ApplyResources(this.gb0, "gb0");
            this.gb0.Name = "gb0";
            this.gb0.TabStop = false;
            // 
            // txtDistLiga
            // 
            resources.ApplyResources(this.txtDistLiga, "txtDistLiga");
            this.txtDistLiga.Name = "txtDistLiga";
            // 
            // lbDistLiga
            // 
            resources.ApplyResources(this.lbDistLiga, "lbDistLiga");
            this.lbDistLiga.Name = "lbDistLiga";
            // 
            // ckbLinesSHP
            // 
            resources.ApplyResources(this.ckbLinesSHP, "ckbLinesSHP");
            this.ckbLinesSHP.Name = "ckbLinesSHP";
            this.ckbLinesSHP.UseVisualStyleBackColor = true;
            // 
            // ckbAtt
            // 
            resources.ApplyResources(this.ckbAtt, "ckbAtt");
            this.ckbAtt.Checked = true;
            this.ckbAtt.CheckState = System.Windows.Forms.CheckState.Checked;
            this.ckbAtt.Name = "ckbAtt";
            this.ckbAtt.UseVisualStyleBackColor = true;
            // 
            // ckbWorkStatus
            // 
            resources.ApplyResources(this.ckbWorkStatus, "ckbWorkStatus");
            this.ckbWorkStatus.Name = "ckbWorkStatus";
            this.ckbWorkStatus.UseVisualStyleBackColor = true;
            // 
            // ckbCoverages
            // 
            resources.ApplyResources(this.ckbCoverages, "ckbCoverages");
            this.ckbCoverages.Name = "ckbCoverages";
            this.ckbCoverages.UseVisualStyleBackColor = true;
            // 
            // LEITURA
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.gb0);
            this.Controls.Add(this.gb2);
            this.Controls.Add(this.btnDisplays);
            this.Controls.Add(this.btnAnalisar);
            this.Controls.Add(this.btnVY1);
            this.Controls.Add(this.lbTasks);
            this.Controls.Add(this.lbLinhas);
            this.Controls.Add(this.chkAllTasks);
            this.Controls.Add(this.chkAllLines);
            this.Controls.Add(this.treeLines);
            this.Controls.Add(this.treeTasks);
            this.Controls.Add(this.txtVersao);
            this.Controls.Add(this.btnCloseL);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.geral);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.barraP);
            this.Controls.Add(this.btnConvert);
            this.Controls.Add(this.btnImport);
            this.Controls.Add(this.pictureBox1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "LEITURA";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.LEITURA_FormClosing);
            this.Load += new System.EventHandler(this.Form1_Load);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.gb2.ResumeLayout(false);
            this.gb2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar)).EndInit();
            this.gb0.ResumeLayout(false);
            this.gb0.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btnImport;
        private System.Windows.Forms.ProgressBar barraP;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ProgressBar geral;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button btnCloseL;
        private System.Windows.Forms.Label txtVersao;
        private System.Collections.Generic.List<string> lSUID = new System.Collections.Generic.List<string>();
        private System.Collections.Generic.List<FieldTask> LCFTT = new System.Collections.Generic.List<FieldTask>();
        private System.Collections.Generic.List<FieldTask> LCFTG = new System.Collections.Generic.List<FieldTask>();
        private System.Windows.Forms.TreeView treeTasks;
        private System.Windows.Forms.TreeView treeLines;
        private System.Windows.Forms.CheckBox chkAllLines;
        private System.Windows.Forms.CheckBox chkAllTasks;
        private System.Windows.Forms.Label lbLinhas;
        private System.Windows.Forms.Label lbTasks;
        private System.Windows.Forms.Button btnVY1;
        private System.Windows.Forms.Button btnAnalisar;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Button btnDisplays;
        private System.Windows.Forms.Button btnConvert;
        private System.Windows.Forms.GroupBox gb2;
        private System.Windows.Forms.Label txt100;
        private System.Windows.Forms.Label txt90;
        private System.Windows.Forms.Label txt80;
        private System.Windows.Forms.Label txt70;
        private System.Windows.Forms.Label txt60;
        private System.Windows.Forms.Label txt50;
        private System.Windows.Forms.Label txt40;
        private System.Windows.Forms.Label txt30;
        private System.Windows.Forms.Label txt20;
        private System.Windows.Forms.Label txt10;
        private System.Windows.Forms.TrackBar trackBar;
        private System.Windows.Forms.GroupBox gb0;
        private System.Windows.Forms.TextBox txtDistLiga;
        private System.Windows.Forms.Label lbDistLiga;
        private System.Windows.Forms.CheckBox ckbLinesSHP;
        private System.Windows.Forms.CheckBox ckbAtt;
        private System.Windows.Forms.CheckBox ckbWorkStatus;
        private System.Windows.Forms.CheckBox ckbCoverages;
    }

}
