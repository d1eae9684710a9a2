namespace GarraTix
{
	partial class EXPORT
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
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EXPORT));
			this.imageListBrands = new System.Windows.Forms.ImageList(this.components);
			this.statusStrip = new System.Windows.Forms.StatusStrip();
			this.pbrImport = new System.Windows.Forms.ToolStripProgressBar();
			this.lbStatus = new System.Windows.Forms.ToolStripStatusLabel();
			this.gbSHP = new System.Windows.Forms.GroupBox();
			this.ckbAddInternals = new System.Windows.Forms.CheckBox();
			this.ckbSubtract = new System.Windows.Forms.CheckBox();
			this.ckbSplitGroups = new System.Windows.Forms.CheckBox();
			this.ckbSplitFolder = new System.Windows.Forms.CheckBox();
			this.gbGeneric = new System.Windows.Forms.GroupBox();
			this.ckbSegmenta = new System.Windows.Forms.CheckBox();
			this.gbJD = new System.Windows.Forms.GroupBox();
			this.ckbJD_Perfil = new System.Windows.Forms.CheckBox();
			this.gbJD_Perfil = new System.Windows.Forms.GroupBox();
			this.cbxJD_Perfil = new System.Windows.Forms.ComboBox();
			this.txtPerfil = new System.Windows.Forms.TextBox();
			this.gbJD_Setup = new System.Windows.Forms.GroupBox();
			this.cbxJD_Setup = new System.Windows.Forms.ComboBox();
			this.ckbJD_1800 = new System.Windows.Forms.CheckBox();
			this.ckbJD_2600 = new System.Windows.Forms.CheckBox();
			this.ckbJD_CC = new System.Windows.Forms.CheckBox();
			this.ckbJD_Gen4_GS3 = new System.Windows.Forms.CheckBox();
			this.gbRateSHP = new System.Windows.Forms.GroupBox();
			this.btnPP_Info = new System.Windows.Forms.Button();
			this.lbRate = new System.Windows.Forms.Label();
			this.nudRate = new System.Windows.Forms.NumericUpDown();
			this.ckbRate = new System.Windows.Forms.CheckBox();
			this.gbBrimeto = new System.Windows.Forms.GroupBox();
			this.ckbJobNames = new System.Windows.Forms.CheckBox();
			this.ckbNewFieldPerAdaptiveGroup = new System.Windows.Forms.CheckBox();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnFolder = new System.Windows.Forms.Button();
			this.txtFolder = new System.Windows.Forms.TextBox();
			this.cbCoords = new System.Windows.Forms.ComboBox();
			this.treeBrands = new System.Windows.Forms.TreeView();
			this.tree = new System.Windows.Forms.TreeView();
			this.btnExpand = new System.Windows.Forms.Button();
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			this.ckbMulti = new System.Windows.Forms.CheckBox();
			this.ckbSelectAll = new System.Windows.Forms.CheckBox();
			this.lbSelect = new System.Windows.Forms.Label();
			this.cbSelect = new System.Windows.Forms.ComboBox();
			this.gbCNH = new System.Windows.Forms.GroupBox();
			this.lbProduto = new System.Windows.Forms.Label();
			this.cbxProductType = new System.Windows.Forms.ComboBox();
			this.ckbSplitFolderByFarm = new System.Windows.Forms.CheckBox();
			this.gbOrgs = new System.Windows.Forms.GroupBox();
			this.btnAuthOrgs = new System.Windows.Forms.Button();
			this.cbxOrgs = new System.Windows.Forms.ComboBox();
			this.ckbAddFarmName = new System.Windows.Forms.CheckBox();
			this.statusStrip.SuspendLayout();
			this.gbSHP.SuspendLayout();
			this.gbGeneric.SuspendLayout();
			this.gbJD.SuspendLayout();
			this.gbJD_Perfil.SuspendLayout();
			this.gbJD_Setup.SuspendLayout();
			this.gbRateSHP.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.nudRate)).BeginInit();
			this.gbBrimeto.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
			this.splitContainer1.Panel1.SuspendLayout();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			this.gbCNH.SuspendLayout();
			this.gbOrgs.SuspendLayout();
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
			this.imageListBrands.Images.SetKeyName(22, "FJDynamics_logo.png");
			this.imageListBrands.Images.SetKeyName(23, "Valtra_AGENGINE.png");
			this.imageListBrands.Images.SetKeyName(24, "Massey_AGENGINE.png");
			// 
			// statusStrip
			// 
			this.statusStrip.ImageScalingSize = new System.Drawing.Size(20, 20);
			this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.pbrImport,
			this.lbStatus});
			this.statusStrip.Location = new System.Drawing.Point(0, 689);
			this.statusStrip.Name = "statusStrip";
			this.statusStrip.Size = new System.Drawing.Size(1182, 34);
			this.statusStrip.TabIndex = 17;
			this.statusStrip.Text = "statusStrip1";
			// 
			// pbrImport
			// 
			this.pbrImport.Name = "pbrImport";
			this.pbrImport.Size = new System.Drawing.Size(150, 26);
			this.pbrImport.Visible = false;
			// 
			// lbStatus
			// 
			this.lbStatus.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lbStatus.ForeColor = System.Drawing.Color.Red;
			this.lbStatus.Name = "lbStatus";
			this.lbStatus.Size = new System.Drawing.Size(54, 28);
			this.lbStatus.Text = "label";
			this.lbStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// gbSHP
			// 
			this.gbSHP.Controls.Add(this.ckbAddInternals);
			this.gbSHP.Controls.Add(this.ckbSubtract);
			this.gbSHP.Controls.Add(this.ckbSplitGroups);
			this.gbSHP.Controls.Add(this.ckbSplitFolder);
			this.gbSHP.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.gbSHP.Location = new System.Drawing.Point(4, 67);
			this.gbSHP.Name = "gbSHP";
			this.gbSHP.Size = new System.Drawing.Size(378, 127);
			this.gbSHP.TabIndex = 0;
			this.gbSHP.TabStop = false;
			this.gbSHP.Text = "Shapefile";
			// 
			// ckbAddInternals
			// 
			this.ckbAddInternals.AutoSize = true;
			this.ckbAddInternals.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbAddInternals.Location = new System.Drawing.Point(6, 97);
			this.ckbAddInternals.Name = "ckbAddInternals";
			this.ckbAddInternals.Size = new System.Drawing.Size(150, 24);
			this.ckbAddInternals.TabIndex = 1;
			this.ckbAddInternals.Text = "ckbAddInternals";
			this.ckbAddInternals.UseVisualStyleBackColor = true;
			// 
			// ckbSubtract
			// 
			this.ckbSubtract.AutoSize = true;
			this.ckbSubtract.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbSubtract.Location = new System.Drawing.Point(6, 72);
			this.ckbSubtract.Name = "ckbSubtract";
			this.ckbSubtract.Size = new System.Drawing.Size(120, 24);
			this.ckbSubtract.TabIndex = 0;
			this.ckbSubtract.Text = "ckbSubtract";
			this.ckbSubtract.UseVisualStyleBackColor = true;
			this.ckbSubtract.CheckedChanged += new System.EventHandler(this.ckbSubtract_CheckedChanged);
			// 
			// ckbSplitGroups
			// 
			this.ckbSplitGroups.AutoSize = true;
			this.ckbSplitGroups.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbSplitGroups.Location = new System.Drawing.Point(6, 47);
			this.ckbSplitGroups.Name = "ckbSplitGroups";
			this.ckbSplitGroups.Size = new System.Drawing.Size(145, 24);
			this.ckbSplitGroups.TabIndex = 0;
			this.ckbSplitGroups.Text = "ckbSplitGroups";
			this.ckbSplitGroups.UseVisualStyleBackColor = true;
			// 
			// ckbSplitFolder
			// 
			this.ckbSplitFolder.AutoSize = true;
			this.ckbSplitFolder.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbSplitFolder.Location = new System.Drawing.Point(6, 21);
			this.ckbSplitFolder.Name = "ckbSplitFolder";
			this.ckbSplitFolder.Size = new System.Drawing.Size(137, 24);
			this.ckbSplitFolder.TabIndex = 0;
			this.ckbSplitFolder.Text = "ckbSplitFolder";
			this.ckbSplitFolder.UseVisualStyleBackColor = true;
			// 
			// gbGeneric
			// 
			this.gbGeneric.Controls.Add(this.ckbSegmenta);
			this.gbGeneric.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.gbGeneric.Location = new System.Drawing.Point(4, 12);
			this.gbGeneric.Name = "gbGeneric";
			this.gbGeneric.Size = new System.Drawing.Size(378, 49);
			this.gbGeneric.TabIndex = 18;
			this.gbGeneric.TabStop = false;
			this.gbGeneric.Text = "gbGeneric";
			// 
			// ckbSegmenta
			// 
			this.ckbSegmenta.AutoSize = true;
			this.ckbSegmenta.Checked = true;
			this.ckbSegmenta.CheckState = System.Windows.Forms.CheckState.Checked;
			this.ckbSegmenta.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbSegmenta.Location = new System.Drawing.Point(6, 21);
			this.ckbSegmenta.Name = "ckbSegmenta";
			this.ckbSegmenta.Size = new System.Drawing.Size(132, 24);
			this.ckbSegmenta.TabIndex = 18;
			this.ckbSegmenta.Text = "ckbSegmenta";
			this.ckbSegmenta.UseVisualStyleBackColor = true;
			// 
			// gbJD
			// 
			this.gbJD.Controls.Add(this.ckbJD_Perfil);
			this.gbJD.Controls.Add(this.gbJD_Perfil);
			this.gbJD.Controls.Add(this.gbJD_Setup);
			this.gbJD.Controls.Add(this.ckbJD_1800);
			this.gbJD.Controls.Add(this.ckbJD_2600);
			this.gbJD.Controls.Add(this.ckbJD_CC);
			this.gbJD.Controls.Add(this.ckbJD_Gen4_GS3);
			this.gbJD.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.gbJD.Location = new System.Drawing.Point(4, 357);
			this.gbJD.Name = "gbJD";
			this.gbJD.Size = new System.Drawing.Size(377, 170);
			this.gbJD.TabIndex = 19;
			this.gbJD.TabStop = false;
			this.gbJD.Text = "RallaRia";
			// 
			// ckbJD_Perfil
			// 
			this.ckbJD_Perfil.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.ckbJD_Perfil.AutoSize = true;
			this.ckbJD_Perfil.Location = new System.Drawing.Point(6, 140);
			this.ckbJD_Perfil.Name = "ckbJD_Perfil";
			this.ckbJD_Perfil.Size = new System.Drawing.Size(96, 24);
			this.ckbJD_Perfil.TabIndex = 11;
			this.ckbJD_Perfil.Text = "ckbPerfil";
			this.ckbJD_Perfil.UseVisualStyleBackColor = true;
			// 
			// gbJD_Perfil
			// 
			this.gbJD_Perfil.Controls.Add(this.cbxJD_Perfil);
			this.gbJD_Perfil.Controls.Add(this.txtPerfil);
			this.gbJD_Perfil.Location = new System.Drawing.Point(192, 75);
			this.gbJD_Perfil.Name = "gbJD_Perfil";
			this.gbJD_Perfil.Size = new System.Drawing.Size(180, 61);
			this.gbJD_Perfil.TabIndex = 10;
			this.gbJD_Perfil.TabStop = false;
			this.gbJD_Perfil.Text = "gbPerfil";
			// 
			// cbxJD_Perfil
			// 
			this.cbxJD_Perfil.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.cbxJD_Perfil.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend;
			this.cbxJD_Perfil.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems;
			this.cbxJD_Perfil.FormattingEnabled = true;
			this.cbxJD_Perfil.Location = new System.Drawing.Point(6, 26);
			this.cbxJD_Perfil.Name = "cbxJD_Perfil";
			this.cbxJD_Perfil.Size = new System.Drawing.Size(168, 28);
			this.cbxJD_Perfil.TabIndex = 10;
			// 
			// txtPerfil
			// 
			this.txtPerfil.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.txtPerfil.Location = new System.Drawing.Point(6, 26);
			this.txtPerfil.Name = "txtPerfil";
			this.txtPerfil.Size = new System.Drawing.Size(168, 27);
			this.txtPerfil.TabIndex = 0;
			this.txtPerfil.Visible = false;
			// 
			// gbJD_Setup
			// 
			this.gbJD_Setup.Controls.Add(this.cbxJD_Setup);
			this.gbJD_Setup.Location = new System.Drawing.Point(6, 75);
			this.gbJD_Setup.Name = "gbJD_Setup";
			this.gbJD_Setup.Size = new System.Drawing.Size(180, 61);
			this.gbJD_Setup.TabIndex = 9;
			this.gbJD_Setup.TabStop = false;
			this.gbJD_Setup.Text = "Setup";
			// 
			// cbxJD_Setup
			// 
			this.cbxJD_Setup.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.cbxJD_Setup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxJD_Setup.FormattingEnabled = true;
			this.cbxJD_Setup.Location = new System.Drawing.Point(7, 26);
			this.cbxJD_Setup.Name = "cbxJD_Setup";
			this.cbxJD_Setup.Size = new System.Drawing.Size(160, 28);
			this.cbxJD_Setup.TabIndex = 0;
			this.cbxJD_Setup.SelectedIndexChanged += new System.EventHandler(this.cbxJD_Setup_SelectedIndexChanged);
			// 
			// ckbJD_1800
			// 
			this.ckbJD_1800.AutoSize = true;
			this.ckbJD_1800.Location = new System.Drawing.Point(206, 48);
			this.ckbJD_1800.Name = "ckbJD_1800";
			this.ckbJD_1800.Size = new System.Drawing.Size(163, 24);
			this.ckbJD_1800.TabIndex = 0;
			this.ckbJD_1800.Text = "GreenStar 2 1800";
			this.ckbJD_1800.UseVisualStyleBackColor = true;
			// 
			// ckbJD_2600
			// 
			this.ckbJD_2600.AutoSize = true;
			this.ckbJD_2600.Location = new System.Drawing.Point(206, 21);
			this.ckbJD_2600.Name = "ckbJD_2600";
			this.ckbJD_2600.Size = new System.Drawing.Size(163, 24);
			this.ckbJD_2600.TabIndex = 0;
			this.ckbJD_2600.Text = "GreenStar 2 2600";
			this.ckbJD_2600.UseVisualStyleBackColor = true;
			// 
			// ckbJD_CC
			// 
			this.ckbJD_CC.AutoSize = true;
			this.ckbJD_CC.Location = new System.Drawing.Point(6, 48);
			this.ckbJD_CC.Name = "ckbJD_CC";
			this.ckbJD_CC.Size = new System.Drawing.Size(212, 24);
			this.ckbJD_CC.TabIndex = 0;
			this.ckbJD_CC.Text = "Command Center (GS2)";
			this.ckbJD_CC.UseVisualStyleBackColor = true;
			// 
			// ckbJD_Gen4_GS3
			// 
			this.ckbJD_Gen4_GS3.AutoSize = true;
			this.ckbJD_Gen4_GS3.Checked = true;
			this.ckbJD_Gen4_GS3.CheckState = System.Windows.Forms.CheckState.Checked;
			this.ckbJD_Gen4_GS3.Location = new System.Drawing.Point(6, 21);
			this.ckbJD_Gen4_GS3.Name = "ckbJD_Gen4_GS3";
			this.ckbJD_Gen4_GS3.Size = new System.Drawing.Size(182, 24);
			this.ckbJD_Gen4_GS3.TabIndex = 0;
			this.ckbJD_Gen4_GS3.Text = "Gen 4 / GreenStar 3";
			this.ckbJD_Gen4_GS3.UseVisualStyleBackColor = true;
			// 
			// gbRateSHP
			// 
			this.gbRateSHP.Controls.Add(this.btnPP_Info);
			this.gbRateSHP.Controls.Add(this.lbRate);
			this.gbRateSHP.Controls.Add(this.nudRate);
			this.gbRateSHP.Controls.Add(this.ckbRate);
			this.gbRateSHP.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.gbRateSHP.Location = new System.Drawing.Point(4, 200);
			this.gbRateSHP.Name = "gbRateSHP";
			this.gbRateSHP.Size = new System.Drawing.Size(378, 64);
			this.gbRateSHP.TabIndex = 20;
			this.gbRateSHP.TabStop = false;
			this.gbRateSHP.Text = "gbRateSHP";
			// 
			// btnPP_Info
			// 
			this.btnPP_Info.BackColor = System.Drawing.Color.Gold;
			this.btnPP_Info.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btnPP_Info.ForeColor = System.Drawing.Color.Red;
			this.btnPP_Info.Location = new System.Drawing.Point(238, 15);
			this.btnPP_Info.Name = "btnPP_Info";
			this.btnPP_Info.Size = new System.Drawing.Size(128, 35);
			this.btnPP_Info.TabIndex = 24;
			this.btnPP_Info.Text = "btnInfo";
			this.btnPP_Info.UseVisualStyleBackColor = false;
			this.btnPP_Info.Click += new System.EventHandler(this.btnPP_Info_Click);
			// 
			// lbRate
			// 
			this.lbRate.AutoSize = true;
			this.lbRate.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lbRate.Location = new System.Drawing.Point(155, 23);
			this.lbRate.Name = "lbRate";
			this.lbRate.Size = new System.Drawing.Size(57, 20);
			this.lbRate.TabIndex = 23;
			this.lbRate.Text = "lbRate";
			// 
			// nudRate
			// 
			this.nudRate.DecimalPlaces = 2;
			this.nudRate.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.nudRate.Increment = new decimal(new int[] {
			1000,
			0,
			0,
			0});
			this.nudRate.Location = new System.Drawing.Point(29, 21);
			this.nudRate.Maximum = new decimal(new int[] {
			1000000,
			0,
			0,
			0});
			this.nudRate.Name = "nudRate";
			this.nudRate.Size = new System.Drawing.Size(120, 28);
			this.nudRate.TabIndex = 22;
			// 
			// ckbRate
			// 
			this.ckbRate.AutoSize = true;
			this.ckbRate.Checked = true;
			this.ckbRate.CheckState = System.Windows.Forms.CheckState.Checked;
			this.ckbRate.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbRate.Location = new System.Drawing.Point(5, 27);
			this.ckbRate.Name = "ckbRate";
			this.ckbRate.Size = new System.Drawing.Size(18, 17);
			this.ckbRate.TabIndex = 0;
			this.ckbRate.UseVisualStyleBackColor = true;
			this.ckbRate.CheckedChanged += new System.EventHandler(this.ckbRate_CheckedChanged);
			// 
			// gbBrimeto
			// 
			this.gbBrimeto.Controls.Add(this.ckbAddFarmName);
			this.gbBrimeto.Controls.Add(this.ckbJobNames);
			this.gbBrimeto.Controls.Add(this.ckbNewFieldPerAdaptiveGroup);
			this.gbBrimeto.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.gbBrimeto.Location = new System.Drawing.Point(4, 533);
			this.gbBrimeto.Name = "gbBrimeto";
			this.gbBrimeto.Size = new System.Drawing.Size(366, 107);
			this.gbBrimeto.TabIndex = 21;
			this.gbBrimeto.TabStop = false;
			this.gbBrimeto.Text = "Brimeto";
			// 
			// ckbJobNames
			// 
			this.ckbJobNames.AutoSize = true;
			this.ckbJobNames.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbJobNames.Location = new System.Drawing.Point(6, 76);
			this.ckbJobNames.Name = "ckbJobNames";
			this.ckbJobNames.Size = new System.Drawing.Size(137, 24);
			this.ckbJobNames.TabIndex = 20;
			this.ckbJobNames.Text = "ckbJobNames";
			this.ckbJobNames.UseVisualStyleBackColor = true;
			// 
			// ckbNewFieldPerAdaptiveGroup
			// 
			this.ckbNewFieldPerAdaptiveGroup.AutoSize = true;
			this.ckbNewFieldPerAdaptiveGroup.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbNewFieldPerAdaptiveGroup.Location = new System.Drawing.Point(6, 21);
			this.ckbNewFieldPerAdaptiveGroup.Name = "ckbNewFieldPerAdaptiveGroup";
			this.ckbNewFieldPerAdaptiveGroup.Size = new System.Drawing.Size(262, 24);
			this.ckbNewFieldPerAdaptiveGroup.TabIndex = 19;
			this.ckbNewFieldPerAdaptiveGroup.Text = "ckbNewFieldPerAdaptiveGroup";
			this.ckbNewFieldPerAdaptiveGroup.UseVisualStyleBackColor = true;
			// 
			// btnOK
			// 
			this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.btnOK.Enabled = false;
			this.btnOK.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btnOK.Location = new System.Drawing.Point(11, 656);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(124, 28);
			this.btnOK.TabIndex = 13;
			this.btnOK.Text = "&OK";
			this.btnOK.UseVisualStyleBackColor = true;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.btnCancel.Location = new System.Drawing.Point(145, 656);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(124, 28);
			this.btnCancel.TabIndex = 14;
			this.btnCancel.Text = "&Cancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// btnFolder
			// 
			this.btnFolder.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btnFolder.Location = new System.Drawing.Point(681, 1);
			this.btnFolder.Name = "btnFolder";
			this.btnFolder.Size = new System.Drawing.Size(45, 28);
			this.btnFolder.TabIndex = 16;
			this.btnFolder.Text = "...";
			this.btnFolder.UseVisualStyleBackColor = true;
			this.btnFolder.Click += new System.EventHandler(this.btnFolder_Click);
			// 
			// txtFolder
			// 
			this.txtFolder.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.txtFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtFolder.Location = new System.Drawing.Point(275, 5);
			this.txtFolder.Name = "txtFolder";
			this.txtFolder.ReadOnly = true;
			this.txtFolder.Size = new System.Drawing.Size(400, 22);
			this.txtFolder.TabIndex = 20;
			this.txtFolder.TabStop = false;
			this.txtFolder.WordWrap = false;
			// 
			// cbCoords
			// 
			this.cbCoords.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.cbCoords.Enabled = false;
			this.cbCoords.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.cbCoords.FormattingEnabled = true;
			this.cbCoords.Location = new System.Drawing.Point(275, 656);
			this.cbCoords.Name = "cbCoords";
			this.cbCoords.Size = new System.Drawing.Size(502, 28);
			this.cbCoords.TabIndex = 19;
			// 
			// treeBrands
			// 
			this.treeBrands.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left)));
			this.treeBrands.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.treeBrands.HideSelection = false;
			this.treeBrands.HotTracking = true;
			this.treeBrands.ImageIndex = 0;
			this.treeBrands.ImageList = this.imageListBrands;
			this.treeBrands.Indent = 35;
			this.treeBrands.ItemHeight = 34;
			this.treeBrands.Location = new System.Drawing.Point(11, 32);
			this.treeBrands.Name = "treeBrands";
			this.treeBrands.SelectedImageIndex = 0;
			this.treeBrands.Size = new System.Drawing.Size(258, 618);
			this.treeBrands.TabIndex = 15;
			this.treeBrands.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeBrands_AfterSelect);
			// 
			// tree
			// 
			this.tree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.tree.CheckBoxes = true;
			this.tree.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.tree.FullRowSelect = true;
			this.tree.Location = new System.Drawing.Point(275, 65);
			this.tree.Name = "tree";
			this.tree.Size = new System.Drawing.Size(501, 585);
			this.tree.TabIndex = 18;
			this.tree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tree_AfterCheck);
			// 
			// btnExpand
			// 
			this.btnExpand.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btnExpand.Location = new System.Drawing.Point(732, 1);
			this.btnExpand.Name = "btnExpand";
			this.btnExpand.Size = new System.Drawing.Size(45, 28);
			this.btnExpand.TabIndex = 22;
			this.btnExpand.Text = ">>";
			this.btnExpand.UseVisualStyleBackColor = true;
			this.btnExpand.Visible = false;
			this.btnExpand.Click += new System.EventHandler(this.btnExpand_Click);
			// 
			// splitContainer1
			// 
			this.splitContainer1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.splitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
			this.splitContainer1.Location = new System.Drawing.Point(0, 0);
			this.splitContainer1.Name = "splitContainer1";
			// 
			// splitContainer1.Panel1
			// 
			this.splitContainer1.Panel1.Controls.Add(this.ckbMulti);
			this.splitContainer1.Panel1.Controls.Add(this.ckbSelectAll);
			this.splitContainer1.Panel1.Controls.Add(this.lbSelect);
			this.splitContainer1.Panel1.Controls.Add(this.cbSelect);
			this.splitContainer1.Panel1.Controls.Add(this.btnExpand);
			this.splitContainer1.Panel1.Controls.Add(this.tree);
			this.splitContainer1.Panel1.Controls.Add(this.treeBrands);
			this.splitContainer1.Panel1.Controls.Add(this.cbCoords);
			this.splitContainer1.Panel1.Controls.Add(this.txtFolder);
			this.splitContainer1.Panel1.Controls.Add(this.btnFolder);
			this.splitContainer1.Panel1.Controls.Add(this.btnCancel);
			this.splitContainer1.Panel1.Controls.Add(this.btnOK);
			this.splitContainer1.Panel1MinSize = 790;
			// 
			// splitContainer1.Panel2
			// 
			this.splitContainer1.Panel2.Controls.Add(this.gbCNH);
			this.splitContainer1.Panel2.Controls.Add(this.gbOrgs);
			this.splitContainer1.Panel2.Controls.Add(this.gbBrimeto);
			this.splitContainer1.Panel2.Controls.Add(this.gbRateSHP);
			this.splitContainer1.Panel2.Controls.Add(this.gbJD);
			this.splitContainer1.Panel2.Controls.Add(this.gbGeneric);
			this.splitContainer1.Panel2.Controls.Add(this.gbSHP);
			this.splitContainer1.Size = new System.Drawing.Size(1182, 689);
			this.splitContainer1.SplitterDistance = 791;
			this.splitContainer1.TabIndex = 18;
			// 
			// ckbMulti
			// 
			this.ckbMulti.AutoSize = true;
			this.ckbMulti.Location = new System.Drawing.Point(12, 6);
			this.ckbMulti.Name = "ckbMulti";
			this.ckbMulti.Size = new System.Drawing.Size(97, 20);
			this.ckbMulti.TabIndex = 38;
			this.ckbMulti.Text = "Multi Export";
			this.ckbMulti.UseVisualStyleBackColor = true;
			this.ckbMulti.CheckedChanged += new System.EventHandler(this.ckbMulti_CheckedChanged);
			// 
			// ckbSelectAll
			// 
			this.ckbSelectAll.AutoSize = true;
			this.ckbSelectAll.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbSelectAll.Location = new System.Drawing.Point(275, 32);
			this.ckbSelectAll.Name = "ckbSelectAll";
			this.ckbSelectAll.Size = new System.Drawing.Size(104, 24);
			this.ckbSelectAll.TabIndex = 37;
			this.ckbSelectAll.Text = "ckbSelect";
			this.ckbSelectAll.UseVisualStyleBackColor = true;
			this.ckbSelectAll.CheckedChanged += new System.EventHandler(this.ckbSelectAll_CheckedChanged);
			// 
			// lbSelect
			// 
			this.lbSelect.AutoSize = true;
			this.lbSelect.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lbSelect.Location = new System.Drawing.Point(275, 59);
			this.lbSelect.Name = "lbSelect";
			this.lbSelect.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.lbSelect.Size = new System.Drawing.Size(69, 20);
			this.lbSelect.TabIndex = 36;
			this.lbSelect.Text = "lbSelect";
			this.lbSelect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.lbSelect.Visible = false;
			// 
			// cbSelect
			// 
			this.cbSelect.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.cbSelect.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.cbSelect.FormattingEnabled = true;
			this.cbSelect.Location = new System.Drawing.Point(456, 33);
			this.cbSelect.Name = "cbSelect";
			this.cbSelect.Size = new System.Drawing.Size(320, 26);
			this.cbSelect.TabIndex = 35;
			this.cbSelect.SelectedIndexChanged += new System.EventHandler(this.cbSelect_SelectedIndexChanged);
			// 
			// gbCNH
			// 
			this.gbCNH.Controls.Add(this.lbProduto);
			this.gbCNH.Controls.Add(this.cbxProductType);
			this.gbCNH.Controls.Add(this.ckbSplitFolderByFarm);
			this.gbCNH.Location = new System.Drawing.Point(4, 270);
			this.gbCNH.Name = "gbCNH";
			this.gbCNH.Size = new System.Drawing.Size(378, 81);
			this.gbCNH.TabIndex = 23;
			this.gbCNH.TabStop = false;
			this.gbCNH.Text = "CNH";
			// 
			// lbProduto
			// 
			this.lbProduto.AutoSize = true;
			this.lbProduto.Location = new System.Drawing.Point(7, 52);
			this.lbProduto.Name = "lbProduto";
			this.lbProduto.Size = new System.Drawing.Size(65, 16);
			this.lbProduto.TabIndex = 3;
			this.lbProduto.Text = "lbProduto";
			// 
			// cbxProductType
			// 
			this.cbxProductType.FormattingEnabled = true;
			this.cbxProductType.Location = new System.Drawing.Point(78, 49);
			this.cbxProductType.Name = "cbxProductType";
			this.cbxProductType.Size = new System.Drawing.Size(288, 24);
			this.cbxProductType.TabIndex = 2;
			this.cbxProductType.SelectedIndexChanged += new System.EventHandler(this.cbxProductType_SelectedIndexChanged);
			// 
			// ckbSplitFolderByFarm
			// 
			this.ckbSplitFolderByFarm.AutoSize = true;
			this.ckbSplitFolderByFarm.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbSplitFolderByFarm.Location = new System.Drawing.Point(6, 21);
			this.ckbSplitFolderByFarm.Name = "ckbSplitFolderByFarm";
			this.ckbSplitFolderByFarm.Size = new System.Drawing.Size(196, 24);
			this.ckbSplitFolderByFarm.TabIndex = 1;
			this.ckbSplitFolderByFarm.Text = "ckbSplitFolderByFarm";
			this.ckbSplitFolderByFarm.UseVisualStyleBackColor = true;
			// 
			// gbOrgs
			// 
			this.gbOrgs.Controls.Add(this.btnAuthOrgs);
			this.gbOrgs.Controls.Add(this.cbxOrgs);
			this.gbOrgs.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.gbOrgs.Location = new System.Drawing.Point(3, 646);
			this.gbOrgs.Name = "gbOrgs";
			this.gbOrgs.Size = new System.Drawing.Size(378, 69);
			this.gbOrgs.TabIndex = 22;
			this.gbOrgs.TabStop = false;
			this.gbOrgs.Text = "gbOrgs";
			// 
			// btnAuthOrgs
			// 
			this.btnAuthOrgs.Location = new System.Drawing.Point(329, 26);
			this.btnAuthOrgs.Name = "btnAuthOrgs";
			this.btnAuthOrgs.Size = new System.Drawing.Size(41, 27);
			this.btnAuthOrgs.TabIndex = 1;
			this.btnAuthOrgs.Text = "*";
			this.btnAuthOrgs.UseVisualStyleBackColor = true;
			this.btnAuthOrgs.Click += new System.EventHandler(this.btnAuthOrgs_Click);
			// 
			// cbxOrgs
			// 
			this.cbxOrgs.FormattingEnabled = true;
			this.cbxOrgs.Location = new System.Drawing.Point(6, 26);
			this.cbxOrgs.Name = "cbxOrgs";
			this.cbxOrgs.Size = new System.Drawing.Size(316, 28);
			this.cbxOrgs.TabIndex = 0;
			this.cbxOrgs.SelectedIndexChanged += new System.EventHandler(this.cbxOrgs_SelectedIndexChanged);
			// 
			// ckbAddFarmName
			// 
			this.ckbAddFarmName.AutoSize = true;
			this.ckbAddFarmName.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.ckbAddFarmName.Location = new System.Drawing.Point(6, 48);
			this.ckbAddFarmName.Name = "ckbAddFarmName";
			this.ckbAddFarmName.Size = new System.Drawing.Size(169, 24);
			this.ckbAddFarmName.TabIndex = 21;
			this.ckbAddFarmName.Text = "ckbAddFarmName";
			this.ckbAddFarmName.UseVisualStyleBackColor = true;
			// 
			// EXPORT
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.ClientSize = new System.Drawing.Size(1182, 723);
			this.ControlBox = false;
			this.Controls.Add(this.statusStrip);
			this.Controls.Add(this.splitContainer1);
			this.MinimumSize = new System.Drawing.Size(700, 500);
			this.Name = "EXPORT";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Export Data";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.EXPORT_FormClosing);
			this.Shown += new System.EventHandler(this.EXPORT_Shown);
			this.statusStrip.ResumeLayout(false);
			this.statusStrip.PerformLayout();
			this.gbSHP.ResumeLayout(false);
			this.gbSHP.PerformLayout();
			this.gbGeneric.ResumeLayout(false);
			this.gbGeneric.PerformLayout();
			this.gbJD.ResumeLayout(false);
			this.gbJD.PerformLayout();
			this.gbJD_Perfil.ResumeLayout(false);
			this.gbJD_Perfil.PerformLayout();
			this.gbJD_Setup.ResumeLayout(false);
			this.gbRateSHP.ResumeLayout(false);
			this.gbRateSHP.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.nudRate)).EndInit();
			this.gbBrimeto.ResumeLayout(false);
			this.gbBrimeto.PerformLayout();
			this.splitContainer1.Panel1.ResumeLayout(false);
			this.splitContainer1.Panel1.PerformLayout();
			this.splitContainer1.Panel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
			this.splitContainer1.ResumeLayout(false);
			this.gbCNH.ResumeLayout(false);
			this.gbCNH.PerformLayout();
			this.gbOrgs.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private System.Windows.Forms.ImageList imageListBrands;
		private System.Windows.Forms.StatusStrip statusStrip;
		private System.Windows.Forms.ToolStripProgressBar pbrImport;
		private System.Windows.Forms.ToolStripStatusLabel lbStatus;
		private System.Windows.Forms.GroupBox gbSHP;
		private System.Windows.Forms.CheckBox ckbSplitGroups;
		private System.Windows.Forms.CheckBox ckbSplitFolder;
		private System.Windows.Forms.GroupBox gbGeneric;
		private System.Windows.Forms.CheckBox ckbSegmenta;
		private System.Windows.Forms.GroupBox gbJD;
		private System.Windows.Forms.CheckBox ckbJD_Perfil;
		private System.Windows.Forms.GroupBox gbJD_Perfil;
		private System.Windows.Forms.ComboBox cbxJD_Perfil;
		private System.Windows.Forms.TextBox txtPerfil;
		private System.Windows.Forms.GroupBox gbJD_Setup;
		private System.Windows.Forms.ComboBox cbxJD_Setup;
		private System.Windows.Forms.CheckBox ckbJD_1800;
		private System.Windows.Forms.CheckBox ckbJD_2600;
		private System.Windows.Forms.CheckBox ckbJD_CC;
		private System.Windows.Forms.CheckBox ckbJD_Gen4_GS3;
		private System.Windows.Forms.GroupBox gbRateSHP;
		private System.Windows.Forms.Button btnPP_Info;
		private System.Windows.Forms.Label lbRate;
		private System.Windows.Forms.NumericUpDown nudRate;
		private System.Windows.Forms.CheckBox ckbRate;
		private System.Windows.Forms.GroupBox gbBrimeto;
		private System.Windows.Forms.CheckBox ckbJobNames;
		private System.Windows.Forms.CheckBox ckbNewFieldPerAdaptiveGroup;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Button btnFolder;
		private System.Windows.Forms.TextBox txtFolder;
		private System.Windows.Forms.ComboBox cbCoords;
		private System.Windows.Forms.TreeView treeBrands;
		private System.Windows.Forms.TreeView tree;
		private System.Windows.Forms.Button btnExpand;
		private System.Windows.Forms.SplitContainer splitContainer1;
		private System.Windows.Forms.GroupBox gbOrgs;
		private System.Windows.Forms.Button btnAuthOrgs;
		private System.Windows.Forms.ComboBox cbxOrgs;
		private System.Windows.Forms.CheckBox ckbSubtract;
		private System.Windows.Forms.CheckBox ckbAddInternals;
		private System.Windows.Forms.Label lbSelect;
		private System.Windows.Forms.ComboBox cbSelect;
		private System.Windows.Forms.CheckBox ckbSelectAll;
		private System.Windows.Forms.GroupBox gbCNH;
		private System.Windows.Forms.CheckBox ckbSplitFolderByFarm;
		private System.Windows.Forms.CheckBox ckbMulti;
		private System.Windows.Forms.ComboBox cbxProductType;
		private System.Windows.Forms.Label lbProduto;
		private System.Windows.Forms.CheckBox ckbAddFarmName;
	}
}
