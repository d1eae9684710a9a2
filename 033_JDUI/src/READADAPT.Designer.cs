namespace JD_UI
{
    partial class READADAPT
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;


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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(READADAPT));
            this.btnConvert = new System.Windows.Forms.Button();
            this.txtCaminho = new System.Windows.Forms.TextBox();
            this.btnFolder = new System.Windows.Forms.Button();
            this.lbStatus = new System.Windows.Forms.Label();
            this.bgw = new System.ComponentModel.BackgroundWorker();
            this.btnStop = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.gb1 = new System.Windows.Forms.GroupBox();
            this.ckbMultiFolder = new System.Windows.Forms.CheckBox();
            this.lbVersao = new System.Windows.Forms.Label();
            this.pbrImport = new System.Windows.Forms.ProgressBar();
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
            this.tree = new System.Windows.Forms.TreeView();
            this.btnImportStream = new System.Windows.Forms.Button();
            this.gb3 = new System.Windows.Forms.GroupBox();
            this.btnExpandFields = new System.Windows.Forms.Button();
            this.lbSelect = new System.Windows.Forms.Label();
            this.cbSelect = new System.Windows.Forms.ComboBox();
            this.gb5 = new System.Windows.Forms.GroupBox();
            this.cbPerfil = new System.Windows.Forms.ComboBox();
            this.ckbTotal = new System.Windows.Forms.CheckBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.btnImport = new System.Windows.Forms.Button();
            this.gb0 = new System.Windows.Forms.GroupBox();
            this.ckbAtts = new System.Windows.Forms.CheckBox();
            this.ckbCoverages = new System.Windows.Forms.CheckBox();
            this.ckbYieldCana = new System.Windows.Forms.CheckBox();
            this.txtDistLiga = new System.Windows.Forms.TextBox();
            this.lbDistLiga = new System.Windows.Forms.Label();
            this.ckbLinesSHP = new System.Windows.Forms.CheckBox();
            this.ckbWorkStatus = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.gb1.SuspendLayout();
            this.gb2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar)).BeginInit();
            this.gb3.SuspendLayout();
            this.gb5.SuspendLayout();
            this.gb0.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnConvert
            // 
            this.btnConvert.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnConvert.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnConvert.Enabled = false;
            this.btnConvert.Location = new System.Drawing.Point(136, 687);
            this.btnConvert.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.btnConvert.Name = "btnConvert";
            this.btnConvert.Size = new System.Drawing.Size(110, 45);
            this.btnConvert.TabIndex = 5;
            this.btnConvert.Text = "Converter";
            this.btnConvert.UseVisualStyleBackColor = true;
            this.btnConvert.Click += new System.EventHandler(this.btnConvert_Click);
            // 
            // txtCaminho
            // 
            this.txtCaminho.Enabled = false;
            this.txtCaminho.Location = new System.Drawing.Point(26, 260);
            this.txtCaminho.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.txtCaminho.Name = "txtCaminho";
            this.txtCaminho.Size = new System.Drawing.Size(282, 23);
            this.txtCaminho.TabIndex = 7;
            // 
            // btnFolder
            // 
            this.btnFolder.Location = new System.Drawing.Point(315, 259);
            this.btnFolder.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.btnFolder.Name = "btnFolder";
            this.btnFolder.Size = new System.Drawing.Size(40, 25);
            this.btnFolder.TabIndex = 8;
            this.btnFolder.Text = "...";
            this.btnFolder.UseVisualStyleBackColor = true;
            this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
            // 
            // lbStatus
            // 
            this.lbStatus.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lbStatus.AutoSize = true;
            this.lbStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbStatus.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.lbStatus.Location = new System.Drawing.Point(15, 656);
            this.lbStatus.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lbStatus.Name = "lbStatus";
            this.lbStatus.Size = new System.Drawing.Size(205, 17);
            this.lbStatus.TabIndex = 9;
            this.lbStatus.Text = "Escolha a pasta GS3_2630";
            // 
            // bgw
            // 
            this.bgw.WorkerReportsProgress = true;
            this.bgw.WorkerSupportsCancellation = true;
            this.bgw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgw_DoWork);
            this.bgw.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.bgw_ProgressChanged);
            this.bgw.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgw_RunWorkerCompleted);
            // 
            // btnStop
            // 
            this.btnStop.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnStop.Enabled = false;
            this.btnStop.Location = new System.Drawing.Point(259, 687);
            this.btnStop.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(110, 45);
            this.btnStop.TabIndex = 10;
            this.btnStop.Text = "Interromper";
            this.btnStop.UseVisualStyleBackColor = true;
            this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(34, 43);
            this.pictureBox1.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(316, 182);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabIndex = 14;
            this.pictureBox1.TabStop = false;
            // 
            // gb1
            // 
            this.gb1.Controls.Add(this.ckbMultiFolder);
            this.gb1.Location = new System.Drawing.Point(15, 236);
            this.gb1.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.gb1.Name = "gb1";
            this.gb1.Padding = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.gb1.Size = new System.Drawing.Size(355, 88);
            this.gb1.TabIndex = 15;
            this.gb1.TabStop = false;
            this.gb1.Text = "Pasta \"GS3_2630\" ou \"JD-Data\"";
            // 
            // ckbMultiFolder
            // 
            this.ckbMultiFolder.AutoSize = true;
            this.ckbMultiFolder.Location = new System.Drawing.Point(11, 56);
            this.ckbMultiFolder.Name = "ckbMultiFolder";
            this.ckbMultiFolder.Size = new System.Drawing.Size(121, 21);
            this.ckbMultiFolder.TabIndex = 0;
            this.ckbMultiFolder.Text = "ckbMultiFolder";
            this.ckbMultiFolder.UseVisualStyleBackColor = true;
            // 
            // lbVersao
            // 
            this.lbVersao.AutoSize = true;
            this.lbVersao.Font = new System.Drawing.Font("Microsoft Sans Serif", 7F);
            this.lbVersao.Location = new System.Drawing.Point(15, 16);
            this.lbVersao.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.lbVersao.Name = "lbVersao";
            this.lbVersao.Size = new System.Drawing.Size(55, 15);
            this.lbVersao.TabIndex = 17;
            this.lbVersao.Text = "lbVersao";
            // 
            // pbrImport
            // 
            this.pbrImport.Location = new System.Drawing.Point(15, 633);
            this.pbrImport.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.pbrImport.MarqueeAnimationSpeed = 50;
            this.pbrImport.Name = "pbrImport";
            this.pbrImport.Size = new System.Drawing.Size(354, 18);
            this.pbrImport.Step = 1;
            this.pbrImport.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.pbrImport.TabIndex = 18;
            this.pbrImport.Visible = false;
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
            this.gb2.Location = new System.Drawing.Point(15, 332);
            this.gb2.Margin = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.gb2.Name = "gb2";
            this.gb2.Padding = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.gb2.Size = new System.Drawing.Size(355, 91);
            this.gb2.TabIndex = 19;
            this.gb2.TabStop = false;
            this.gb2.Text = "Percentual de Pontos a importar";
            // 
            // txt100
            // 
            this.txt100.AutoSize = true;
            this.txt100.Location = new System.Drawing.Point(311, 63);
            this.txt100.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt100.Name = "txt100";
            this.txt100.Size = new System.Drawing.Size(32, 17);
            this.txt100.TabIndex = 21;
            this.txt100.Text = "100";
            this.txt100.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt90
            // 
            this.txt90.AutoSize = true;
            this.txt90.Location = new System.Drawing.Point(281, 63);
            this.txt90.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt90.Name = "txt90";
            this.txt90.Size = new System.Drawing.Size(24, 17);
            this.txt90.TabIndex = 21;
            this.txt90.Text = "90";
            this.txt90.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt80
            // 
            this.txt80.AutoSize = true;
            this.txt80.Location = new System.Drawing.Point(248, 63);
            this.txt80.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt80.Name = "txt80";
            this.txt80.Size = new System.Drawing.Size(24, 17);
            this.txt80.TabIndex = 21;
            this.txt80.Text = "80";
            this.txt80.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt70
            // 
            this.txt70.AutoSize = true;
            this.txt70.Location = new System.Drawing.Point(215, 63);
            this.txt70.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt70.Name = "txt70";
            this.txt70.Size = new System.Drawing.Size(24, 17);
            this.txt70.TabIndex = 21;
            this.txt70.Text = "70";
            this.txt70.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt60
            // 
            this.txt60.AutoSize = true;
            this.txt60.Location = new System.Drawing.Point(183, 63);
            this.txt60.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt60.Name = "txt60";
            this.txt60.Size = new System.Drawing.Size(24, 17);
            this.txt60.TabIndex = 21;
            this.txt60.Text = "60";
            this.txt60.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt50
            // 
            this.txt50.AutoSize = true;
            this.txt50.Location = new System.Drawing.Point(151, 63);
            this.txt50.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt50.Name = "txt50";
            this.txt50.Size = new System.Drawing.Size(24, 17);
            this.txt50.TabIndex = 21;
            this.txt50.Text = "50";
            this.txt50.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt40
            // 
            this.txt40.AutoSize = true;
            this.txt40.Location = new System.Drawing.Point(118, 63);
            this.txt40.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt40.Name = "txt40";
            this.txt40.Size = new System.Drawing.Size(24, 17);
            this.txt40.TabIndex = 21;
            this.txt40.Text = "40";
            this.txt40.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt30
            // 
            this.txt30.AutoSize = true;
            this.txt30.Location = new System.Drawing.Point(82, 63);
            this.txt30.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt30.Name = "txt30";
            this.txt30.Size = new System.Drawing.Size(24, 17);
            this.txt30.TabIndex = 21;
            this.txt30.Text = "30";
            this.txt30.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt20
            // 
            this.txt20.AutoSize = true;
            this.txt20.Location = new System.Drawing.Point(50, 63);
            this.txt20.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt20.Name = "txt20";
            this.txt20.Size = new System.Drawing.Size(24, 17);
            this.txt20.TabIndex = 21;
            this.txt20.Text = "20";
            this.txt20.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // txt10
            // 
            this.txt10.AutoSize = true;
            this.txt10.Location = new System.Drawing.Point(17, 63);
            this.txt10.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.txt10.Name = "txt10";
            this.txt10.Size = new System.Drawing.Size(24, 17);
            this.txt10.TabIndex = 21;
            this.txt10.Text = "10";
            this.txt10.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // trackBar
            // 
            this.trackBar.LargeChange = 1;
            this.trackBar.Location = new System.Drawing.Point(10, 23);
            this.trackBar.Margin = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.trackBar.Maximum = 9;
            this.trackBar.Name = "trackBar";
            this.trackBar.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.trackBar.Size = new System.Drawing.Size(330, 56);
            this.trackBar.TabIndex = 20;
            this.trackBar.ValueChanged += new System.EventHandler(this.trackBar_ValueChanged);
            // 
            // tree
            // 
            this.tree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tree.CheckBoxes = true;
            this.tree.Enabled = false;
            this.tree.Location = new System.Drawing.Point(13, 22);
            this.tree.Margin = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.tree.Name = "tree";
            this.tree.Size = new System.Drawing.Size(390, 558);
            this.tree.TabIndex = 21;
            this.tree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterCheck);
            this.tree.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.tree_BeforeExpand);
            // 
            // btnImportStream
            // 
            this.btnImportStream.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnImportStream.Enabled = false;
            this.btnImportStream.Location = new System.Drawing.Point(13, 617);
            this.btnImportStream.Margin = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.btnImportStream.Name = "btnImportStream";
            this.btnImportStream.Size = new System.Drawing.Size(151, 29);
            this.btnImportStream.TabIndex = 22;
            this.btnImportStream.Text = "Listar Conteúdo";
            this.btnImportStream.UseVisualStyleBackColor = true;
            this.btnImportStream.Click += new System.EventHandler(this.ImportStream_Click);
            // 
            // gb3
            // 
            this.gb3.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gb3.Controls.Add(this.btnExpandFields);
            this.gb3.Controls.Add(this.lbSelect);
            this.gb3.Controls.Add(this.cbSelect);
            this.gb3.Controls.Add(this.tree);
            this.gb3.Controls.Add(this.btnImportStream);
            this.gb3.Location = new System.Drawing.Point(393, 80);
            this.gb3.Margin = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.gb3.Name = "gb3";
            this.gb3.Padding = new System.Windows.Forms.Padding(2, 3, 2, 3);
            this.gb3.Size = new System.Drawing.Size(416, 652);
            this.gb3.TabIndex = 24;
            this.gb3.TabStop = false;
            this.gb3.Text = "Filtro de Cliente / Fazenda / Talhão";
            // 
            // btnExpandFields
            // 
            this.btnExpandFields.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.btnExpandFields.Enabled = false;
            this.btnExpandFields.Location = new System.Drawing.Point(184, 617);
            this.btnExpandFields.Name = "btnExpandFields";
            this.btnExpandFields.Size = new System.Drawing.Size(219, 29);
            this.btnExpandFields.TabIndex = 35;
            this.btnExpandFields.Text = "btnExpandFields";
            this.btnExpandFields.UseVisualStyleBackColor = true;
            this.btnExpandFields.Click += new System.EventHandler(this.btnExpandFields_Click);
            // 
            // lbSelect
            // 
            this.lbSelect.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lbSelect.AutoSize = true;
            this.lbSelect.Location = new System.Drawing.Point(15, 589);
            this.lbSelect.Name = "lbSelect";
            this.lbSelect.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lbSelect.Size = new System.Drawing.Size(58, 17);
            this.lbSelect.TabIndex = 34;
            this.lbSelect.Text = "lbSelect";
            this.lbSelect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // cbSelect
            // 
            this.cbSelect.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.cbSelect.FormattingEnabled = true;
            this.cbSelect.Location = new System.Drawing.Point(156, 586);
            this.cbSelect.Name = "cbSelect";
            this.cbSelect.Size = new System.Drawing.Size(247, 25);
            this.cbSelect.TabIndex = 33;
            this.cbSelect.SelectedIndexChanged += new System.EventHandler(this.cbSelect_SelectedIndexChanged);
            // 
            // gb5
            // 
            this.gb5.Controls.Add(this.cbPerfil);
            this.gb5.Location = new System.Drawing.Point(393, 16);
            this.gb5.Name = "gb5";
            this.gb5.Size = new System.Drawing.Size(416, 58);
            this.gb5.TabIndex = 27;
            this.gb5.TabStop = false;
            this.gb5.Text = "Escolha o Perfil desejado";
            // 
            // cbPerfil
            // 
            this.cbPerfil.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.cbPerfil.Enabled = false;
            this.cbPerfil.FormattingEnabled = true;
            this.cbPerfil.Location = new System.Drawing.Point(13, 22);
            this.cbPerfil.Name = "cbPerfil";
            this.cbPerfil.Size = new System.Drawing.Size(390, 25);
            this.cbPerfil.TabIndex = 0;
            this.cbPerfil.SelectionChangeCommitted += new System.EventHandler(this.cbPerfil_SelectionChangeCommitted);
            // 
            // ckbTotal
            // 
            this.ckbTotal.AutoSize = true;
            this.ckbTotal.Location = new System.Drawing.Point(668, 31);
            this.ckbTotal.Name = "ckbTotal";
            this.ckbTotal.Size = new System.Drawing.Size(165, 38);
            this.ckbTotal.TabIndex = 28;
            this.ckbTotal.Text = "Mostrar a quantidade\ntotal de pontos";
            this.toolTip1.SetToolTip(this.ckbTotal, "Conta e mostra a quantidade total de pontos de cada talhão listado.\n\nObs: Depend" +
        "endo da quantidade de pontos, a velocidade de listagem do conteúdo diminuirá con" +
        "sideravelmente.");
            this.ckbTotal.UseVisualStyleBackColor = true;
            this.ckbTotal.Visible = false;
            // 
            // toolTip1
            // 
            this.toolTip1.AutoPopDelay = 10000;
            this.toolTip1.InitialDelay = 200;
            this.toolTip1.IsBalloon = true;
            this.toolTip1.ReshowDelay = 100;
            // 
            // btnImport
            // 
            this.btnImport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnImport.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnImport.Enabled = false;
            this.btnImport.Location = new System.Drawing.Point(15, 687);
            this.btnImport.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.btnImport.Name = "btnImport";
            this.btnImport.Size = new System.Drawing.Size(110, 45);
            this.btnImport.TabIndex = 6;
            this.btnImport.Text = "Importar";
            this.btnImport.UseVisualStyleBackColor = true;
            this.btnImport.Click += new System.EventHandler(this.btnImport_Click);
            // 
            // gb0
            // 
            this.gb0.Controls.Add(this.ckbAtts);
            this.gb0.Controls.Add(this.ckbCoverages);
            this.gb0.Controls.Add(this.ckbYieldCana);
            this.gb0.Controls.Add(this.txtDistLiga);
            this.gb0.Controls.Add(this.lbDistLiga);
            this.gb0.Controls.Add(this.ckbLinesSHP);
            this.gb0.Controls.Add(this.ckbWorkStatus);
            this.gb0.Location = new System.Drawing.Point(15, 429);
            this.gb0.Name = "gb0";
            this.gb0.Size = new System.Drawing.Size(354, 190);
            this.gb0.TabIndex = 29;
            this.gb0.TabStop = false;
            this.gb0.Text = "Opções:";
            // 
            // ckbAtts
            // 
            this.ckbAtts.AutoSize = true;
            this.ckbAtts.Checked = true;
            this.ckbAtts.CheckState = System.Windows.Forms.CheckState.Checked;
            this.ckbAtts.Location = new System.Drawing.Point(154, 126);
            this.ckbAtts.Name = "ckbAtts";
            this.ckbAtts.Size = new System.Drawing.Size(76, 21);
            this.ckbAtts.TabIndex = 6;
            this.ckbAtts.Text = "ckbAtts";
            this.ckbAtts.UseVisualStyleBackColor = true;
            this.ckbAtts.Visible = false;
            // 
            // ckbCoverages
            // 
            this.ckbCoverages.AutoSize = true;
            this.ckbCoverages.Location = new System.Drawing.Point(7, 50);
            this.ckbCoverages.Name = "ckbCoverages";
            this.ckbCoverages.Size = new System.Drawing.Size(120, 21);
            this.ckbCoverages.TabIndex = 5;
            this.ckbCoverages.Text = "ckbCoverages";
            this.ckbCoverages.UseVisualStyleBackColor = true;
            // 
            // ckbYieldCana
            // 
            this.ckbYieldCana.AutoSize = true;
            this.ckbYieldCana.Location = new System.Drawing.Point(7, 156);
            this.ckbYieldCana.Name = "ckbYieldCana";
            this.ckbYieldCana.Size = new System.Drawing.Size(116, 21);
            this.ckbYieldCana.TabIndex = 4;
            this.ckbYieldCana.Text = "ckbYieldCana";
            this.ckbYieldCana.UseVisualStyleBackColor = true;
            // 
            // txtDistLiga
            // 
            this.txtDistLiga.Enabled = false;
            this.txtDistLiga.Location = new System.Drawing.Point(7, 126);
            this.txtDistLiga.MaxLength = 4;
            this.txtDistLiga.Name = "txtDistLiga";
            this.txtDistLiga.Size = new System.Drawing.Size(51, 23);
            this.txtDistLiga.TabIndex = 3;
            this.txtDistLiga.Text = "2.5";
            this.txtDistLiga.TextChanged += new System.EventHandler(this.txtDistLiga_TextChanged);
            this.txtDistLiga.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtDistLiga_KeyPress);
            this.txtDistLiga.Leave += new System.EventHandler(this.txtDistLiga_Leave);
            // 
            // lbDistLiga
            // 
            this.lbDistLiga.AutoSize = true;
            this.lbDistLiga.Location = new System.Drawing.Point(6, 106);
            this.lbDistLiga.Name = "lbDistLiga";
            this.lbDistLiga.Size = new System.Drawing.Size(70, 17);
            this.lbDistLiga.TabIndex = 2;
            this.lbDistLiga.Text = "lbDistLiga";
            // 
            // ckbLinesSHP
            // 
            this.ckbLinesSHP.AutoSize = true;
            this.ckbLinesSHP.Location = new System.Drawing.Point(7, 77);
            this.ckbLinesSHP.Name = "ckbLinesSHP";
            this.ckbLinesSHP.Size = new System.Drawing.Size(114, 21);
            this.ckbLinesSHP.TabIndex = 1;
            this.ckbLinesSHP.Text = "ckbLinesSHP";
            this.ckbLinesSHP.UseVisualStyleBackColor = true;
            this.ckbLinesSHP.CheckedChanged += new System.EventHandler(this.ckbLinesSHP_CheckedChanged);
            // 
            // ckbWorkStatus
            // 
            this.ckbWorkStatus.AutoSize = true;
            this.ckbWorkStatus.Location = new System.Drawing.Point(7, 23);
            this.ckbWorkStatus.Name = "ckbWorkStatus";
            this.ckbWorkStatus.Size = new System.Drawing.Size(125, 21);
            this.ckbWorkStatus.TabIndex = 0;
            this.ckbWorkStatus.Text = "ckbWorkStatus";
            this.ckbWorkStatus.UseVisualStyleBackColor = true;
            // 
            // READADAPT
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 17F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnStop;
            this.ClientSize = new System.Drawing.Size(823, 753);
            this.Controls.Add(this.gb0);
            this.Controls.Add(this.ckbTotal);
            this.Controls.Add(this.gb5);
            this.Controls.Add(this.gb2);
            this.Controls.Add(this.pbrImport);
            this.Controls.Add(this.lbVersao);
            this.Controls.Add(this.btnConvert);
            this.Controls.Add(this.lbStatus);
            this.Controls.Add(this.btnFolder);
            this.Controls.Add(this.txtCaminho);
            this.Controls.Add(this.btnImport);
            this.Controls.Add(this.btnStop);
            this.Controls.Add(this.gb1);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.gb3);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(2, 5, 2, 5);
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(1499, 800);
            this.MinimumSize = new System.Drawing.Size(841, 800);
            this.Name = "READADAPT";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "AgroCAD Field Data Manager";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.READADAPT_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.gb1.ResumeLayout(false);
            this.gb1.PerformLayout();
            this.gb2.ResumeLayout(false);
            this.gb2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar)).EndInit();
            this.gb3.ResumeLayout(false);
            this.gb3.PerformLayout();
            this.gb5.ResumeLayout(false);
            this.gb0.ResumeLayout(false);
            this.gb0.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        private System.Windows.Forms.Button btnConvert;
        private System.Windows.Forms.TextBox txtCaminho;
        private System.Windows.Forms.Button btnFolder;
        private System.Windows.Forms.Label lbStatus;
        private System.ComponentModel.BackgroundWorker bgw;
        private System.Windows.Forms.Button btnStop;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.GroupBox gb1;
        private System.Windows.Forms.Label lbVersao;
        private System.Windows.Forms.ProgressBar pbrImport;
        private System.Windows.Forms.GroupBox gb2;
        private System.Windows.Forms.TrackBar trackBar;
        private System.Windows.Forms.Label txt100;
        private System.Windows.Forms.Label txt50;
        private System.Windows.Forms.Label txt10;
        private System.Windows.Forms.Label txt90;
        private System.Windows.Forms.Label txt80;
        private System.Windows.Forms.Label txt70;
        private System.Windows.Forms.Label txt60;
        private System.Windows.Forms.Label txt40;
        private System.Windows.Forms.Label txt30;
        private System.Windows.Forms.Label txt20;
        private System.Windows.Forms.TreeView tree;
        private System.Windows.Forms.Button btnImportStream;
        private System.Windows.Forms.GroupBox gb3;
        private System.Windows.Forms.GroupBox gb5;
        private System.Windows.Forms.ComboBox cbPerfil;
        private System.Windows.Forms.CheckBox ckbTotal;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Button btnImport;
        private System.Windows.Forms.GroupBox gb0;
        private System.Windows.Forms.CheckBox ckbWorkStatus;
        private System.Windows.Forms.TextBox txtDistLiga;
        private System.Windows.Forms.Label lbDistLiga;
        private System.Windows.Forms.CheckBox ckbLinesSHP;
        private System.Windows.Forms.CheckBox ckbYieldCana;
        private System.Windows.Forms.Label lbSelect;
        private System.Windows.Forms.ComboBox cbSelect;
        private System.Windows.Forms.Button btnExpandFields;
        private System.Windows.Forms.CheckBox ckbMultiFolder;
        private System.Windows.Forms.CheckBox ckbCoverages;
        private System.Windows.Forms.CheckBox ckbAtts;
    }
}
