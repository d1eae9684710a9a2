namespace GarraTix
{
	partial class IMPORT
	{
		#region Windows Form Designer generated code

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(IMPORT));
			this.imageListBrands = new System.Windows.Forms.ImageList(this.components);
			this.statusStrip = new System.Windows.Forms.StatusStrip();
			this.pbrImport = new System.Windows.Forms.ToolStripProgressBar();
			this.lbStatus = new System.Windows.Forms.ToolStripStatusLabel();
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			this.treeBrands = new System.Windows.Forms.TreeView();
			this.tree = new System.Windows.Forms.TreeView();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnConvert = new System.Windows.Forms.Button();
			this.btnFolder = new System.Windows.Forms.Button();
			this.txtFolder = new System.Windows.Forms.TextBox();
			this.cbCoords = new System.Windows.Forms.ComboBox();
			this.btnExpand = new System.Windows.Forms.Button();
			this.btnExpandFields = new System.Windows.Forms.Button();
			this.lbSelect = new System.Windows.Forms.Label();
			this.cbSelect = new System.Windows.Forms.ComboBox();
			this.gbGeneric = new System.Windows.Forms.GroupBox();
			this.ckbWorkStatus = new System.Windows.Forms.CheckBox();
			this.ckbSubfolders = new System.Windows.Forms.CheckBox();
			this.ckbLandmarks = new System.Windows.Forms.CheckBox();
			this.ckbAtts = new System.Windows.Forms.CheckBox();
			this.ckbCvtInnerRingsRate = new System.Windows.Forms.CheckBox();
			this.ckbGenerateSHP = new System.Windows.Forms.CheckBox();
			this.gbPercent = new System.Windows.Forms.GroupBox();
			this.trackBar = new System.Windows.Forms.TrackBar();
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
			this.gbOrgs = new System.Windows.Forms.GroupBox();
			this.cbxOrgs = new System.Windows.Forms.ComboBox();
			this.btnAuthOrgs = new System.Windows.Forms.Button();
			this.gbJD = new System.Windows.Forms.GroupBox();
			this.ckbPerfil = new System.Windows.Forms.CheckBox();
			this.cbPerfil = new System.Windows.Forms.ComboBox();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.ttPerfil = new System.Windows.Forms.ToolTip(this.components);
			this.statusStrip.SuspendLayout();
			this.gbGeneric.SuspendLayout();
			this.gbPercent.SuspendLayout();
			this.gbOrgs.SuspendLayout();
			this.gbJD.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.trackBar)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
			this.splitContainer1.Panel1.SuspendLayout();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			this.SuspendLayout();
			// 
			// imageListBrands
			// 
			this.imageListBrands.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListBrands.ImageStream")));
			this.imageListBrands.TransparentColor = System.Drawing.Color.Transparent;
			this.imageListBrands.Images.SetKeyName(0, "WELVEDEX-ICON6.png");
			this.imageListBrands.Images.SetKeyName(1, "CNH3-ICON.png");
			this.imageListBrands.Images.SetKeyName(2, "FEND QUADRADO.png");
			this.imageListBrands.Images.SetKeyName(3, "HEXAGON.png");
			this.imageListBrands.Images.SetKeyName(4, "isoxml.png");
			this.imageListBrands.Images.SetKeyName(5, "WELBEBEX2.png");
			this.imageListBrands.Images.SetKeyName(6, "JDP.bmp");
			this.imageListBrands.Images.SetKeyName(7, "OpsCenter_ico.png");
			this.imageListBrands.Images.SetKeyName(8, "LP3.png");
			this.imageListBrands.Images.SetKeyName(9, "PLA-ICON.png");
			this.imageListBrands.Images.SetKeyName(10, "pp.png");
			this.imageListBrands.Images.SetKeyName(11, "Raven_Novo.png");
			this.imageListBrands.Images.SetKeyName(12, "SHP.png");
			this.imageListBrands.Images.SetKeyName(13, "solinftec.png");
			this.imageListBrands.Images.SetKeyName(14, "priverex1.png");
			this.imageListBrands.Images.SetKeyName(15, "TAP_icon.ico");
			this.imageListBrands.Images.SetKeyName(16, "Selvatro_Logo_TallBlueBlackRGB.png");
			this.imageListBrands.Images.SetKeyName(17, "brimeto_figura.png");
			this.imageListBrands.Images.SetKeyName(18, "BRIMETO-ICON7.png");
			this.imageListBrands.Images.SetKeyName(19, "VELBEVO QUADRADO.jpg");
			this.imageListBrands.Images.SetKeyName(20, "DJI_logo.png");
			this.imageListBrands.Images.SetKeyName(21, "AGRES_logo_cropped.png");
			this.imageListBrands.Images.SetKeyName(22, "Verion_logo.png");
			this.imageListBrands.Images.SetKeyName(23, "FJDynamics_logo.png");
			// 
			// statusStrip
			// 
			this.statusStrip.ImageScalingSize = new System.Drawing.Size(20, 20);
			this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.pbrImport,
			this.lbStatus});
			this.statusStrip.Location = new System.Drawing.Point(0, 689);
			this.statusStrip.Name = "statusStrip";
			this.statusStrip.Size = new System.Drawing.Size(1276, 34);
			this.statusStrip.TabIndex = 17;
			this.statusStrip.Text = "statusStrip1";
			// 
			// pbrImport
			// 
			this.pbrImport.Name = "pbrImport";
			this.pbrImport.Size = new System.Drawing.Size(150, 26);
			// 
			// lbStatus
			// 
			this.lbStatus.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lbStatus.Name = "lbStatus";
			this.lbStatus.Size = new System.Drawing.Size(54, 28);
			this.lbStatus.Text = "label";
			// 
			// splitContainer1
			// 
			this.splitContainer1.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.splitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
			this.splitContainer1.Location = new System.Drawing.Point(0, 0);
			this.splitContainer1.Name = "splitContainer1";
			// 
			// splitContainer1.Panel1
			// 
			this.splitContainer1.Panel1.Controls.Add(this.btnExpandFields);
			this.splitContainer1.Panel1.Controls.Add(this.lbSelect);
			this.splitContainer1.Panel1.Controls.Add(this.cbSelect);
			this.splitContainer1.Panel1.Controls.Add(this.btnExpand);
			this.splitContainer1.Panel1.Controls.Add(this.tree);
			this.splitContainer1.Panel1.Controls.Add(this.treeBrands);
			this.splitContainer1.Panel1.Controls.Add(this.cbCoords);
			this.splitContainer1.Panel1.Controls.Add(this.txtFolder);
			this.splitContainer1.Panel1.Controls.Add(this.btnFolder);
			this.splitContainer1.Panel1.Controls.Add(this.btnConvert);
			this.splitContainer1.Panel1.Controls.Add(this.btnCancel);
			this.splitContainer1.Panel1.Controls.Add(this.btnOK);
			// 
			// splitContainer1.Panel2
			// 
			this.splitContainer1.Panel2.Controls.Add(this.gbJD);
			this.splitContainer1.Panel2.Controls.Add(this.gbOrgs);
			this.splitContainer1.Panel2.Controls.Add(this.gbPercent);
			this.splitContainer1.Panel2.Controls.Add(this.gbGeneric);
			this.splitContainer1.Size = new System.Drawing.Size(1276, 689);
			this.splitContainer1.SplitterDistance = 790;
			this.splitContainer1.TabIndex = 18;
			// 
			// treeBrands
			// 
			this.treeBrands.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left));
			this.treeBrands.HideSelection = false;
			this.treeBrands.ImageIndex = 0;
			this.treeBrands.ImageList = this.imageListBrands;
			this.treeBrands.SelectedImageIndex = 0;
			this.treeBrands.Location = new System.Drawing.Point(11, 32);
			this.treeBrands.Name = "treeBrands";
			this.treeBrands.Size = new System.Drawing.Size(258, 618);
			this.treeBrands.TabIndex = 0;
			this.treeBrands.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeBrands_AfterSelect);
			// 
			// tree
			// 
			this.tree.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.tree.CheckBoxes = true;
			this.tree.Location = new System.Drawing.Point(275, 65);
			this.tree.Name = "tree";
			this.tree.Size = new System.Drawing.Size(501, 585);
			this.tree.TabIndex = 1;
			this.tree.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.tree_BeforeExpand);
			this.tree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterCheck);
			this.tree.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.tree_NodeMouseClick);
			// 
			// btnOK
			// 
			this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left));
			this.btnOK.Location = new System.Drawing.Point(11, 656);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(124, 28);
			this.btnOK.TabIndex = 2;
			this.btnOK.Text = "&OK";
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left));
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(145, 656);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(124, 28);
			this.btnCancel.TabIndex = 3;
			this.btnCancel.Text = "&Cancel";
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// btnFolder
			// 
			this.btnFolder.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right));
			this.btnFolder.Location = new System.Drawing.Point(681, 1);
			this.btnFolder.Name = "btnFolder";
			this.btnFolder.Size = new System.Drawing.Size(45, 28);
			this.btnFolder.TabIndex = 4;
			this.btnFolder.Text = "...";
			this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
			// 
			// txtFolder
			// 
			this.txtFolder.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.txtFolder.ReadOnly = true;
			this.txtFolder.Location = new System.Drawing.Point(275, 5);
			this.txtFolder.Name = "txtFolder";
			this.txtFolder.Size = new System.Drawing.Size(400, 22);
			this.txtFolder.TabIndex = 5;
			// 
			// btnExpand
			// 
			this.btnExpand.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right));
			this.btnExpand.Location = new System.Drawing.Point(732, 1);
			this.btnExpand.Name = "btnExpand";
			this.btnExpand.Size = new System.Drawing.Size(45, 28);
			this.btnExpand.TabIndex = 6;
			this.btnExpand.Text = ">";
			this.btnExpand.Click += new System.EventHandler(this.btnExpand_Click);
			// 
			// lbSelect
			// 
			this.lbSelect.AutoSize = true;
			this.lbSelect.Location = new System.Drawing.Point(275, 38);
			this.lbSelect.Name = "lbSelect";
			this.lbSelect.Size = new System.Drawing.Size(90, 20);
			this.lbSelect.TabIndex = 7;
			this.lbSelect.Text = "lbSelect";
			// 
			// cbSelect
			// 
			this.cbSelect.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.cbSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbSelect.Location = new System.Drawing.Point(371, 34);
			this.cbSelect.Name = "cbSelect";
			this.cbSelect.Size = new System.Drawing.Size(300, 28);
			this.cbSelect.TabIndex = 8;
			this.cbSelect.SelectedIndexChanged += new System.EventHandler(this.cbSelect_SelectedIndexChanged);
			// 
			// btnExpandFields
			// 
			this.btnExpandFields.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right));
			this.btnExpandFields.Location = new System.Drawing.Point(681, 33);
			this.btnExpandFields.Name = "btnExpandFields";
			this.btnExpandFields.Size = new System.Drawing.Size(96, 28);
			this.btnExpandFields.TabIndex = 9;
			this.btnExpandFields.Text = "+";
			this.btnExpandFields.Click += new System.EventHandler(this.btnExpandFields_Click);
			// 
			// cbCoords
			// 
			this.cbCoords.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right));
			this.cbCoords.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbCoords.Location = new System.Drawing.Point(405, 656);
			this.cbCoords.Name = "cbCoords";
			this.cbCoords.Size = new System.Drawing.Size(372, 28);
			this.cbCoords.TabIndex = 10;
			// 
			// btnConvert
			// 
			this.btnConvert.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left));
			this.btnConvert.Location = new System.Drawing.Point(275, 656);
			this.btnConvert.Name = "btnConvert";
			this.btnConvert.Size = new System.Drawing.Size(124, 28);
			this.btnConvert.TabIndex = 11;
			this.btnConvert.Text = "btnConvert";
			this.btnConvert.Click += new System.EventHandler(this.btnConvert_Click);
			// 
			// gbGeneric
			// 
			this.gbGeneric.Controls.Add(this.ckbGenerateSHP);
			this.gbGeneric.Controls.Add(this.ckbCvtInnerRingsRate);
			this.gbGeneric.Controls.Add(this.ckbAtts);
			this.gbGeneric.Controls.Add(this.ckbLandmarks);
			this.gbGeneric.Controls.Add(this.ckbSubfolders);
			this.gbGeneric.Controls.Add(this.ckbWorkStatus);
			this.gbGeneric.Location = new System.Drawing.Point(4, 12);
			this.gbGeneric.Name = "gbGeneric";
			this.gbGeneric.Size = new System.Drawing.Size(470, 180);
			this.gbGeneric.TabIndex = 0;
			this.gbGeneric.TabStop = false;
			this.gbGeneric.Text = "gbGeneric";
			// 
			// ckbWorkStatus
			// 
			this.ckbWorkStatus.AutoSize = true;
			this.ckbWorkStatus.Location = new System.Drawing.Point(6, 21);
			this.ckbWorkStatus.Name = "ckbWorkStatus";
			this.ckbWorkStatus.Size = new System.Drawing.Size(300, 24);
			this.ckbWorkStatus.TabIndex = 0;
			this.ckbWorkStatus.Text = "ckbWorkStatus";
			// 
			// ckbSubfolders
			// 
			this.ckbSubfolders.AutoSize = true;
			this.ckbSubfolders.Location = new System.Drawing.Point(6, 47);
			this.ckbSubfolders.Name = "ckbSubfolders";
			this.ckbSubfolders.Size = new System.Drawing.Size(300, 24);
			this.ckbSubfolders.TabIndex = 1;
			this.ckbSubfolders.Text = "ckbSubfolders";
			// 
			// ckbLandmarks
			// 
			this.ckbLandmarks.AutoSize = true;
			this.ckbLandmarks.Location = new System.Drawing.Point(6, 73);
			this.ckbLandmarks.Name = "ckbLandmarks";
			this.ckbLandmarks.Size = new System.Drawing.Size(300, 24);
			this.ckbLandmarks.TabIndex = 2;
			this.ckbLandmarks.Text = "ckbLandmarks";
			// 
			// ckbAtts
			// 
			this.ckbAtts.AutoSize = true;
			this.ckbAtts.Checked = true;
			this.ckbAtts.CheckState = System.Windows.Forms.CheckState.Checked;
			this.ckbAtts.Location = new System.Drawing.Point(6, 99);
			this.ckbAtts.Name = "ckbAtts";
			this.ckbAtts.Size = new System.Drawing.Size(300, 24);
			this.ckbAtts.TabIndex = 3;
			this.ckbAtts.Text = "ckbAtts";
			// 
			// ckbCvtInnerRingsRate
			// 
			this.ckbCvtInnerRingsRate.AutoSize = true;
			this.ckbCvtInnerRingsRate.Location = new System.Drawing.Point(6, 125);
			this.ckbCvtInnerRingsRate.Name = "ckbCvtInnerRingsRate";
			this.ckbCvtInnerRingsRate.Size = new System.Drawing.Size(300, 24);
			this.ckbCvtInnerRingsRate.TabIndex = 4;
			this.ckbCvtInnerRingsRate.Text = "ckbCvtInnerRingsRate";
			// 
			// ckbGenerateSHP
			// 
			this.ckbGenerateSHP.AutoSize = true;
			this.ckbGenerateSHP.Location = new System.Drawing.Point(6, 151);
			this.ckbGenerateSHP.Name = "ckbGenerateSHP";
			this.ckbGenerateSHP.Size = new System.Drawing.Size(300, 24);
			this.ckbGenerateSHP.TabIndex = 5;
			this.ckbGenerateSHP.Text = "ckbGenerateSHP";
			// 
			// gbPercent
			// 
			this.gbPercent.Controls.Add(this.txt10);
			this.gbPercent.Controls.Add(this.txt20);
			this.gbPercent.Controls.Add(this.txt30);
			this.gbPercent.Controls.Add(this.txt40);
			this.gbPercent.Controls.Add(this.txt50);
			this.gbPercent.Controls.Add(this.txt60);
			this.gbPercent.Controls.Add(this.txt70);
			this.gbPercent.Controls.Add(this.txt80);
			this.gbPercent.Controls.Add(this.txt90);
			this.gbPercent.Controls.Add(this.txt100);
			this.gbPercent.Controls.Add(this.trackBar);
			this.gbPercent.Location = new System.Drawing.Point(4, 198);
			this.gbPercent.Name = "gbPercent";
			this.gbPercent.Size = new System.Drawing.Size(470, 90);
			this.gbPercent.TabIndex = 1;
			this.gbPercent.TabStop = false;
			this.gbPercent.Text = "gbPercent";
			// 
			// trackBar
			// 
			this.trackBar.LargeChange = 1;
			this.trackBar.Maximum = 9;
			this.trackBar.Location = new System.Drawing.Point(6, 21);
			this.trackBar.Name = "trackBar";
			this.trackBar.Size = new System.Drawing.Size(456, 45);
			this.trackBar.TabIndex = 0;
			this.trackBar.ValueChanged += new System.EventHandler(this.trackBar_ValueChanged);
			// 
			// txt100
			// 
			this.txt100.AutoSize = true;
			this.txt100.Location = new System.Drawing.Point(10, 64);
			this.txt100.Name = "txt100";
			this.txt100.Size = new System.Drawing.Size(40, 20);
			this.txt100.Text = "100%";
			// 
			// txt90
			// 
			this.txt90.AutoSize = true;
			this.txt90.Location = new System.Drawing.Point(58, 64);
			this.txt90.Name = "txt90";
			this.txt90.Size = new System.Drawing.Size(40, 20);
			this.txt90.Text = "90%";
			// 
			// txt80
			// 
			this.txt80.AutoSize = true;
			this.txt80.Location = new System.Drawing.Point(106, 64);
			this.txt80.Name = "txt80";
			this.txt80.Size = new System.Drawing.Size(40, 20);
			this.txt80.Text = "80%";
			// 
			// txt70
			// 
			this.txt70.AutoSize = true;
			this.txt70.Location = new System.Drawing.Point(154, 64);
			this.txt70.Name = "txt70";
			this.txt70.Size = new System.Drawing.Size(40, 20);
			this.txt70.Text = "70%";
			// 
			// txt60
			// 
			this.txt60.AutoSize = true;
			this.txt60.Location = new System.Drawing.Point(202, 64);
			this.txt60.Name = "txt60";
			this.txt60.Size = new System.Drawing.Size(40, 20);
			this.txt60.Text = "60%";
			// 
			// txt50
			// 
			this.txt50.AutoSize = true;
			this.txt50.Location = new System.Drawing.Point(250, 64);
			this.txt50.Name = "txt50";
			this.txt50.Size = new System.Drawing.Size(40, 20);
			this.txt50.Text = "50%";
			// 
			// txt40
			// 
			this.txt40.AutoSize = true;
			this.txt40.Location = new System.Drawing.Point(298, 64);
			this.txt40.Name = "txt40";
			this.txt40.Size = new System.Drawing.Size(40, 20);
			this.txt40.Text = "40%";
			// 
			// txt30
			// 
			this.txt30.AutoSize = true;
			this.txt30.Location = new System.Drawing.Point(346, 64);
			this.txt30.Name = "txt30";
			this.txt30.Size = new System.Drawing.Size(40, 20);
			this.txt30.Text = "30%";
			// 
			// txt20
			// 
			this.txt20.AutoSize = true;
			this.txt20.Location = new System.Drawing.Point(394, 64);
			this.txt20.Name = "txt20";
			this.txt20.Size = new System.Drawing.Size(40, 20);
			this.txt20.Text = "20%";
			// 
			// txt10
			// 
			this.txt10.AutoSize = true;
			this.txt10.Location = new System.Drawing.Point(442, 64);
			this.txt10.Name = "txt10";
			this.txt10.Size = new System.Drawing.Size(40, 20);
			this.txt10.Text = "10%";
			// 
			// gbOrgs
			// 
			this.gbOrgs.Controls.Add(this.btnAuthOrgs);
			this.gbOrgs.Controls.Add(this.cbxOrgs);
			this.gbOrgs.Location = new System.Drawing.Point(4, 294);
			this.gbOrgs.Name = "gbOrgs";
			this.gbOrgs.Size = new System.Drawing.Size(470, 64);
			this.gbOrgs.TabIndex = 2;
			this.gbOrgs.TabStop = false;
			this.gbOrgs.Text = "gbOrgs";
			// 
			// cbxOrgs
			// 
			this.cbxOrgs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxOrgs.Location = new System.Drawing.Point(6, 26);
			this.cbxOrgs.Name = "cbxOrgs";
			this.cbxOrgs.Size = new System.Drawing.Size(370, 28);
			this.cbxOrgs.TabIndex = 0;
			this.cbxOrgs.SelectedIndexChanged += new System.EventHandler(this.cbxOrgs_SelectedIndexChanged);
			// 
			// btnAuthOrgs
			// 
			this.btnAuthOrgs.Location = new System.Drawing.Point(382, 25);
			this.btnAuthOrgs.Name = "btnAuthOrgs";
			this.btnAuthOrgs.Size = new System.Drawing.Size(82, 30);
			this.btnAuthOrgs.TabIndex = 1;
			this.btnAuthOrgs.Text = "+";
			this.btnAuthOrgs.Click += new System.EventHandler(this.btnAuthOrgs_Click);
			// 
			// gbJD
			// 
			this.gbJD.Controls.Add(this.cbPerfil);
			this.gbJD.Controls.Add(this.ckbPerfil);
			this.gbJD.Location = new System.Drawing.Point(4, 364);
			this.gbJD.Name = "gbJD";
			this.gbJD.Size = new System.Drawing.Size(470, 64);
			this.gbJD.TabIndex = 3;
			this.gbJD.TabStop = false;
			this.gbJD.Text = "RallaRia";
			// 
			// ckbPerfil
			// 
			this.ckbPerfil.AutoSize = true;
			this.ckbPerfil.Location = new System.Drawing.Point(6, 28);
			this.ckbPerfil.Name = "ckbPerfil";
			this.ckbPerfil.Size = new System.Drawing.Size(96, 24);
			this.ckbPerfil.TabIndex = 0;
			this.ckbPerfil.Text = "ckbPerfil";
			this.ckbPerfil.CheckedChanged += new System.EventHandler(this.ckbPerfil_CheckedChanged);
			// 
			// cbPerfil
			// 
			this.cbPerfil.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbPerfil.Enabled = false;
			this.cbPerfil.Location = new System.Drawing.Point(150, 26);
			this.cbPerfil.Name = "cbPerfil";
			this.cbPerfil.Size = new System.Drawing.Size(314, 28);
			this.cbPerfil.TabIndex = 1;
			this.cbPerfil.SelectedIndexChanged += new System.EventHandler(this.cbPerfil_SelectedIndexChanged);
			// 
			// IMPORT
			// 
			this.AcceptButton = this.btnOK;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(1276, 723);
			this.Controls.Add(this.statusStrip);
			this.Controls.Add(this.splitContainer1);
			this.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.MinimizeBox = false;
			this.Name = "IMPORT";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Import Data";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.IMPORT_FormClosing);
			this.statusStrip.ResumeLayout(false);
			this.statusStrip.PerformLayout();
			this.gbGeneric.ResumeLayout(false);
			this.gbGeneric.PerformLayout();
			this.gbPercent.ResumeLayout(false);
			this.gbPercent.PerformLayout();
			this.gbOrgs.ResumeLayout(false);
			this.gbOrgs.PerformLayout();
			this.gbJD.ResumeLayout(false);
			this.gbJD.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.trackBar)).EndInit();
			this.splitContainer1.Panel1.ResumeLayout(false);
			this.splitContainer1.Panel1.PerformLayout();
			this.splitContainer1.Panel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
			this.splitContainer1.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion
	}
}
