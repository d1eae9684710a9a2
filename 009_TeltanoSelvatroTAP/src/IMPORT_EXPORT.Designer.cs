namespace Teltano.Selvatro.TAP
{
    partial class IMPORT_EXPORT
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(IMPORT_EXPORT));
            this.btnLimpaLogin = new System.Windows.Forms.Button();
            this.status = new System.Windows.Forms.ToolStripStatusLabel();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.btnDownload = new System.Windows.Forms.Button();
            this.gbServer = new System.Windows.Forms.GroupBox();
            this.treeRemote = new System.Windows.Forms.TreeView();
            this.lViewRemote = new System.Windows.Forms.ListView();
            this.FileName = new System.Windows.Forms.ColumnHeader();
            this.FileSize = new System.Windows.Forms.ColumnHeader();
            this.FileCreated = new System.Windows.Forms.ColumnHeader();
            this.icons = new System.Windows.Forms.ImageList(this.components);
            this.txtVersao = new System.Windows.Forms.Label();
            this.btnConnect = new System.Windows.Forms.Button();
            this.gbLocal = new System.Windows.Forms.GroupBox();
            this.lViewLocal = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.treeLocal = new System.Windows.Forms.TreeView();
            this.btnUpload = new System.Windows.Forms.Button();
            this.iconsShell = new System.Windows.Forms.ImageList(this.components);
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.btnDelete = new System.Windows.Forms.Button();
            this.btnCreateFolder = new System.Windows.Forms.Button();
            this.statusStrip1.SuspendLayout();
            this.gbServer.SuspendLayout();
            this.gbLocal.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // btnLimpaLogin
            // 
            this.btnLimpaLogin.BackColor = System.Drawing.SystemColors.Control;
            this.btnLimpaLogin.Enabled = false;
            this.btnLimpaLogin.Location = new System.Drawing.Point(875, 12);
            this.btnLimpaLogin.Name = "btnLimpaLogin";
            this.btnLimpaLogin.Size = new System.Drawing.Size(170, 27);
            this.btnLimpaLogin.TabIndex = 16;
            this.btnLimpaLogin.Text = "Apagar dados de login";
            this.btnLimpaLogin.UseVisualStyleBackColor = false;
            this.btnLimpaLogin.Click += new System.EventHandler(this.btnLimpaLogin_Click);
            // 
            // status
            // 
            this.status.Name = "status";
            this.status.Size = new System.Drawing.Size(0, 16);
            // 
            // statusStrip1
            // 
            this.statusStrip1.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.status});
            this.statusStrip1.Location = new System.Drawing.Point(0, 644);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(1382, 22);
            this.statusStrip1.TabIndex = 19;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // btnDownload
            // 
            this.btnDownload.Enabled = false;
            this.btnDownload.Location = new System.Drawing.Point(674, 442);
            this.btnDownload.Name = "btnDownload";
            this.btnDownload.Size = new System.Drawing.Size(33, 30);
            this.btnDownload.TabIndex = 14;
            this.btnDownload.Text = "<-";
            this.btnDownload.UseVisualStyleBackColor = true;
            this.btnDownload.Click += new System.EventHandler(this.btnDownload_Click);
            // 
            // gbServer
            // 
            this.gbServer.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gbServer.Controls.Add(this.treeRemote);
            this.gbServer.Controls.Add(this.lViewRemote);
            this.gbServer.Location = new System.Drawing.Point(709, 51);
            this.gbServer.Name = "gbServer";
            this.gbServer.Size = new System.Drawing.Size(660, 587);
            this.gbServer.TabIndex = 17;
            this.gbServer.TabStop = false;
            this.gbServer.Text = "TAP Server";
            // 
            // treeRemote
            // 
            this.treeRemote.ItemHeight = 19;
            this.treeRemote.Location = new System.Drawing.Point(6, 21);
            this.treeRemote.Name = "treeRemote";
            this.treeRemote.Size = new System.Drawing.Size(648, 127);
            this.treeRemote.TabIndex = 4;
            this.treeRemote.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.treeRemote_BeforeExpand);
            this.treeRemote.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeRemote_AfterSelect);
            // 
            // lViewRemote
            // 
            this.lViewRemote.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.lViewRemote.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.FileName,
            this.FileSize,
            this.FileCreated});
            this.lViewRemote.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lViewRemote.HideSelection = false;
            this.lViewRemote.LabelWrap = false;
            this.lViewRemote.Location = new System.Drawing.Point(6, 154);
            this.lViewRemote.Name = "lViewRemote";
            this.lViewRemote.Size = new System.Drawing.Size(648, 430);
            this.lViewRemote.SmallImageList = this.icons;
            this.lViewRemote.TabIndex = 3;
            this.lViewRemote.UseCompatibleStateImageBehavior = false;
            this.lViewRemote.View = System.Windows.Forms.View.Details;
            this.lViewRemote.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.listViewRemote_ItemSelectionChanged);
            this.lViewRemote.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.listViewRemote_MouseDoubleClick);
            // 
            // FileName
            // 
            this.FileName.Text = "Name";
            this.FileName.Width = 300;
            // 
            // FileSize
            // 
            this.FileSize.Text = "Size";
            this.FileSize.Width = 80;
            // 
            // FileCreated
            // 
            this.FileCreated.Text = "FileCreated";
            this.FileCreated.Width = 200;
            // 
            // icons
            // 
            this.icons.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("icons.ImageStream")));
            this.icons.TransparentColor = System.Drawing.Color.Transparent;
            this.icons.Images.SetKeyName(0, "ASX_Previous_blue_16x.png");
            this.icons.Images.SetKeyName(1, "ASX_Next_blue_16x.png");
            this.icons.Images.SetKeyName(2, "Document_16x.png");
            this.icons.Images.SetKeyName(3, "DocumentOK_16x.png");
            this.icons.Images.SetKeyName(4, "AddFolder_inverse_16x.png");
            this.icons.Images.SetKeyName(5, "FolderClosed_16x.png");
            this.icons.Images.SetKeyName(6, "FolderOpened_16x.png");
            this.icons.Images.SetKeyName(7, "ZipFile_16x.png");
            this.icons.Images.SetKeyName(8, "Trash_16x.png");
            // 
            // txtVersao
            // 
            this.txtVersao.AutoSize = true;
            this.txtVersao.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.5F);
            this.txtVersao.Location = new System.Drawing.Point(90, 19);
            this.txtVersao.Name = "txtVersao";
            this.txtVersao.Size = new System.Drawing.Size(43, 13);
            this.txtVersao.TabIndex = 20;
            this.txtVersao.Text = "Versão:";
            this.txtVersao.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // btnConnect
            // 
            this.btnConnect.BackColor = System.Drawing.SystemColors.Control;
            this.btnConnect.Location = new System.Drawing.Point(709, 12);
            this.btnConnect.Name = "btnConnect";
            this.btnConnect.Size = new System.Drawing.Size(160, 27);
            this.btnConnect.TabIndex = 13;
            this.btnConnect.Text = "Conectar";
            this.btnConnect.UseVisualStyleBackColor = false;
            this.btnConnect.Click += new System.EventHandler(this.btnConnect_Click);
            // 
            // gbLocal
            // 
            this.gbLocal.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.gbLocal.Controls.Add(this.lViewLocal);
            this.gbLocal.Controls.Add(this.treeLocal);
            this.gbLocal.Location = new System.Drawing.Point(12, 51);
            this.gbLocal.Name = "gbLocal";
            this.gbLocal.Size = new System.Drawing.Size(660, 590);
            this.gbLocal.TabIndex = 22;
            this.gbLocal.TabStop = false;
            this.gbLocal.Text = "Local";
            // 
            // lViewLocal
            // 
            this.lViewLocal.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lViewLocal.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3});
            this.lViewLocal.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lViewLocal.HideSelection = false;
            this.lViewLocal.LabelWrap = false;
            this.lViewLocal.Location = new System.Drawing.Point(8, 154);
            this.lViewLocal.Name = "lViewLocal";
            this.lViewLocal.Size = new System.Drawing.Size(646, 433);
            this.lViewLocal.SmallImageList = this.icons;
            this.lViewLocal.TabIndex = 4;
            this.lViewLocal.UseCompatibleStateImageBehavior = false;
            this.lViewLocal.View = System.Windows.Forms.View.Details;
            this.lViewLocal.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.lViewLocal_ItemSelectionChanged);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "Name";
            this.columnHeader1.Width = 300;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Size";
            this.columnHeader2.Width = 80;
            // 
            // columnHeader3
            // 
            this.columnHeader3.Text = "FileCreated";
            this.columnHeader3.Width = 200;
            // 
            // treeLocal
            // 
            this.treeLocal.ItemHeight = 19;
            this.treeLocal.Location = new System.Drawing.Point(8, 21);
            this.treeLocal.Name = "treeLocal";
            this.treeLocal.Size = new System.Drawing.Size(646, 127);
            this.treeLocal.TabIndex = 2;
            this.treeLocal.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.treeLocal_BeforeExpand);
            this.treeLocal.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeLocal_AfterSelect);
            // 
            // btnUpload
            // 
            this.btnUpload.Enabled = false;
            this.btnUpload.Location = new System.Drawing.Point(674, 406);
            this.btnUpload.Name = "btnUpload";
            this.btnUpload.Size = new System.Drawing.Size(33, 30);
            this.btnUpload.TabIndex = 24;
            this.btnUpload.Text = "->";
            this.btnUpload.UseVisualStyleBackColor = true;
            this.btnUpload.Click += new System.EventHandler(this.btnUpload_Click);
            // 
            // iconsShell
            // 
            this.iconsShell.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.iconsShell.ImageSize = new System.Drawing.Size(16, 16);
            this.iconsShell.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::Teltano.Selvatro.TAP.Properties.Resources.TAP_icon;
            this.pictureBox1.Location = new System.Drawing.Point(12, -1);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(62, 54);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabIndex = 25;
            this.pictureBox1.TabStop = false;
            // 
            // btnDelete
            // 
            this.btnDelete.Enabled = false;
            this.btnDelete.ImageList = this.icons;
            this.btnDelete.Location = new System.Drawing.Point(1210, 16);
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.Size = new System.Drawing.Size(32, 23);
            this.btnDelete.TabIndex = 26;
            this.btnDelete.Text = "D";
            this.btnDelete.UseVisualStyleBackColor = true;
            this.btnDelete.Click += new System.EventHandler(this.btnDelete_Click);
            // 
            // btnCreateFolder
            // 
            this.btnCreateFolder.Enabled = false;
            this.btnCreateFolder.ImageList = this.icons;
            this.btnCreateFolder.Location = new System.Drawing.Point(1172, 16);
            this.btnCreateFolder.Name = "btnCreateFolder";
            this.btnCreateFolder.Size = new System.Drawing.Size(32, 23);
            this.btnCreateFolder.TabIndex = 27;
            this.btnCreateFolder.Text = "C";
            this.btnCreateFolder.UseVisualStyleBackColor = true;
            this.btnCreateFolder.Click += new System.EventHandler(this.btnCreateFolder_Click);
            // 
            // IMPORT_EXPORT
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(1382, 666);
            this.Controls.Add(this.btnCreateFolder);
            this.Controls.Add(this.btnDelete);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.btnUpload);
            this.Controls.Add(this.gbLocal);
            this.Controls.Add(this.btnLimpaLogin);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.btnDownload);
            this.Controls.Add(this.gbServer);
            this.Controls.Add(this.txtVersao);
            this.Controls.Add(this.btnConnect);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "IMPORT_EXPORT";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "AgroCAD <-> TAP";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.IMPORT_FormClosing);
            this.Load += new System.EventHandler(this.IMPORT_EXPORT_Load);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.gbServer.ResumeLayout(false);
            this.gbLocal.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btnLimpaLogin;
        private System.Windows.Forms.ToolStripStatusLabel status;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.Button btnDownload;
        private System.Windows.Forms.GroupBox gbServer;
        private System.Windows.Forms.Label txtVersao;
        private System.Windows.Forms.Button btnConnect;
        private System.Windows.Forms.ImageList icons;
        private System.Windows.Forms.ListView lViewRemote;
        private System.Windows.Forms.ColumnHeader FileName;
        private System.Windows.Forms.ColumnHeader FileSize;
        private System.Windows.Forms.ColumnHeader FileCreated;
        private System.Windows.Forms.GroupBox gbLocal;
        private System.Windows.Forms.TreeView treeLocal;
        private System.Windows.Forms.Button btnUpload;
        private System.Windows.Forms.ImageList iconsShell;
        private System.Windows.Forms.TreeView treeRemote;
        private System.Windows.Forms.ListView lViewLocal;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader3;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Button btnDelete;
        private System.Windows.Forms.Button btnCreateFolder;
    }
}
