namespace ExportaDados
{
    partial class frmExportar
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblCaminho;
        private System.Windows.Forms.TextBox txtCaminho;
        private System.Windows.Forms.Button btnAbrir;
        private System.Windows.Forms.Label lblPerfil;
        private System.Windows.Forms.TextBox txtPerfil;
        private System.Windows.Forms.GroupBox gbMonitor;
        private System.Windows.Forms.RadioButton rdbGreenStar;
        private System.Windows.Forms.RadioButton rdbGS2;
        private System.Windows.Forms.RadioButton rdbGS21800;
        private System.Windows.Forms.RadioButton rdbSDU;
        private System.Windows.Forms.Label lblSetup;
        private System.Windows.Forms.ComboBox cbxSetup;
        private System.Windows.Forms.Button btnLer;
        private System.Windows.Forms.ComboBox cbxCliente;
        private System.Windows.Forms.Button btnExcCli;
        private System.Windows.Forms.ComboBox cbxFazenda;
        private System.Windows.Forms.Button btnAddFaz;
        private System.Windows.Forms.Button btnExcFaz;
        private System.Windows.Forms.ComboBox cbxTalhão;
        private System.Windows.Forms.Button btnAddTal;
        private System.Windows.Forms.Button btnExcTal;
        private System.Windows.Forms.CheckBox ckbSegmenta;
        private System.Windows.Forms.Button btnExportar;
        private System.Windows.Forms.Button btnCurvas;
        private System.Windows.Forms.ProgressBar pbrExport;
        private System.ComponentModel.BackgroundWorker bgw;

        private void InitializeComponent()
        {
            this.lblCaminho = new System.Windows.Forms.Label();
            this.txtCaminho = new System.Windows.Forms.TextBox();
            this.btnAbrir = new System.Windows.Forms.Button();
            this.lblPerfil = new System.Windows.Forms.Label();
            this.txtPerfil = new System.Windows.Forms.TextBox();
            this.gbMonitor = new System.Windows.Forms.GroupBox();
            this.rdbGreenStar = new System.Windows.Forms.RadioButton();
            this.rdbGS2 = new System.Windows.Forms.RadioButton();
            this.rdbGS21800 = new System.Windows.Forms.RadioButton();
            this.rdbSDU = new System.Windows.Forms.RadioButton();
            this.lblSetup = new System.Windows.Forms.Label();
            this.cbxSetup = new System.Windows.Forms.ComboBox();
            this.btnLer = new System.Windows.Forms.Button();
            this.cbxCliente = new System.Windows.Forms.ComboBox();
            this.btnExcCli = new System.Windows.Forms.Button();
            this.cbxFazenda = new System.Windows.Forms.ComboBox();
            this.btnAddFaz = new System.Windows.Forms.Button();
            this.btnExcFaz = new System.Windows.Forms.Button();
            this.cbxTalhão = new System.Windows.Forms.ComboBox();
            this.btnAddTal = new System.Windows.Forms.Button();
            this.btnExcTal = new System.Windows.Forms.Button();
            this.ckbSegmenta = new System.Windows.Forms.CheckBox();
            this.btnExportar = new System.Windows.Forms.Button();
            this.btnCurvas = new System.Windows.Forms.Button();
            this.pbrExport = new System.Windows.Forms.ProgressBar();
            this.bgw = new System.ComponentModel.BackgroundWorker();
            this.gbMonitor.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblCaminho
            // 
            this.lblCaminho.Location = new System.Drawing.Point(12, 15);
            this.lblCaminho.Size = new System.Drawing.Size(80, 20);
            this.lblCaminho.Text = "Cartão";
            // 
            // txtCaminho
            // 
            this.txtCaminho.Location = new System.Drawing.Point(95, 12);
            this.txtCaminho.Name = "txtCaminho";
            this.txtCaminho.Size = new System.Drawing.Size(300, 20);
            this.txtCaminho.TextChanged += new System.EventHandler(this.txtCaminho_TextChanged);
            // 
            // btnAbrir
            // 
            this.btnAbrir.Location = new System.Drawing.Point(400, 10);
            this.btnAbrir.Name = "btnAbrir";
            this.btnAbrir.Size = new System.Drawing.Size(75, 23);
            this.btnAbrir.Text = "...";
            this.btnAbrir.Click += new System.EventHandler(this.btnAbrir_Click);
            // 
            // lblPerfil
            // 
            this.lblPerfil.Location = new System.Drawing.Point(12, 43);
            this.lblPerfil.Size = new System.Drawing.Size(80, 20);
            this.lblPerfil.Text = "Perfil";
            // 
            // txtPerfil
            // 
            this.txtPerfil.Location = new System.Drawing.Point(95, 40);
            this.txtPerfil.Name = "txtPerfil";
            this.txtPerfil.Size = new System.Drawing.Size(150, 20);
            this.txtPerfil.KeyUp += new System.Windows.Forms.KeyEventHandler(this.txtPerfil_KeyUp);
            // 
            // gbMonitor
            // 
            this.gbMonitor.Controls.Add(this.rdbGreenStar);
            this.gbMonitor.Controls.Add(this.rdbGS2);
            this.gbMonitor.Controls.Add(this.rdbGS21800);
            this.gbMonitor.Controls.Add(this.rdbSDU);
            this.gbMonitor.Location = new System.Drawing.Point(12, 68);
            this.gbMonitor.Size = new System.Drawing.Size(463, 45);
            this.gbMonitor.Text = "Monitor";
            // 
            // rdbGreenStar
            // 
            this.rdbGreenStar.Checked = true;
            this.rdbGreenStar.Enabled = false;
            this.rdbGreenStar.Location = new System.Drawing.Point(10, 18);
            this.rdbGreenStar.Name = "rdbGreenStar";
            this.rdbGreenStar.Size = new System.Drawing.Size(110, 20);
            this.rdbGreenStar.TabStop = true;
            this.rdbGreenStar.Text = "GS3 2630";
            // 
            // rdbGS2
            // 
            this.rdbGS2.Enabled = false;
            this.rdbGS2.Location = new System.Drawing.Point(125, 18);
            this.rdbGS2.Name = "rdbGS2";
            this.rdbGS2.Size = new System.Drawing.Size(110, 20);
            this.rdbGS2.Text = "GS2 RCD";
            // 
            // rdbGS21800
            // 
            this.rdbGS21800.Enabled = false;
            this.rdbGS21800.Location = new System.Drawing.Point(240, 18);
            this.rdbGS21800.Name = "rdbGS21800";
            this.rdbGS21800.Size = new System.Drawing.Size(110, 20);
            this.rdbGS21800.Text = "GS2 1800";
            // 
            // rdbSDU
            // 
            this.rdbSDU.Enabled = false;
            this.rdbSDU.Location = new System.Drawing.Point(355, 18);
            this.rdbSDU.Name = "rdbSDU";
            this.rdbSDU.Size = new System.Drawing.Size(100, 20);
            this.rdbSDU.Text = "SDU";
            // 
            // lblSetup
            // 
            this.lblSetup.Location = new System.Drawing.Point(12, 125);
            this.lblSetup.Size = new System.Drawing.Size(80, 20);
            this.lblSetup.Text = "Setup";
            // 
            // cbxSetup
            // 
            this.cbxSetup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxSetup.Enabled = false;
            this.cbxSetup.Location = new System.Drawing.Point(95, 122);
            this.cbxSetup.Name = "cbxSetup";
            this.cbxSetup.Size = new System.Drawing.Size(300, 21);
            // 
            // btnLer
            // 
            this.btnLer.Enabled = false;
            this.btnLer.Location = new System.Drawing.Point(400, 120);
            this.btnLer.Name = "btnLer";
            this.btnLer.Size = new System.Drawing.Size(75, 23);
            this.btnLer.Text = "Ler";
            this.btnLer.Click += new System.EventHandler(this.btnLer_Click);
            // 
            // cbxCliente
            // 
            this.cbxCliente.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxCliente.Location = new System.Drawing.Point(95, 152);
            this.cbxCliente.Name = "cbxCliente";
            this.cbxCliente.Size = new System.Drawing.Size(220, 21);
            this.cbxCliente.SelectedIndexChanged += new System.EventHandler(this.cbxCliente_SelectedIndexChanged);
            // 
            // btnExcCli
            // 
            this.btnExcCli.Enabled = false;
            this.btnExcCli.Location = new System.Drawing.Point(400, 150);
            this.btnExcCli.Name = "btnExcCli";
            this.btnExcCli.Size = new System.Drawing.Size(75, 23);
            this.btnExcCli.Text = "Excluir";
            this.btnExcCli.Click += new System.EventHandler(this.btnExcCli_Click);
            // 
            // cbxFazenda
            // 
            this.cbxFazenda.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxFazenda.Enabled = false;
            this.cbxFazenda.Location = new System.Drawing.Point(95, 182);
            this.cbxFazenda.Name = "cbxFazenda";
            this.cbxFazenda.Size = new System.Drawing.Size(220, 21);
            this.cbxFazenda.SelectedIndexChanged += new System.EventHandler(this.cbxFazenda_SelectedIndexChanged);
            // 
            // btnAddFaz
            // 
            this.btnAddFaz.Enabled = false;
            this.btnAddFaz.Location = new System.Drawing.Point(320, 180);
            this.btnAddFaz.Name = "btnAddFaz";
            this.btnAddFaz.Size = new System.Drawing.Size(75, 23);
            this.btnAddFaz.Text = "Incluir";
            // 
            // btnExcFaz
            // 
            this.btnExcFaz.Enabled = false;
            this.btnExcFaz.Location = new System.Drawing.Point(400, 180);
            this.btnExcFaz.Name = "btnExcFaz";
            this.btnExcFaz.Size = new System.Drawing.Size(75, 23);
            this.btnExcFaz.Text = "Excluir";
            this.btnExcFaz.Click += new System.EventHandler(this.btnExcFaz_Click);
            // 
            // cbxTalhão
            // 
            this.cbxTalhão.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxTalhão.Enabled = false;
            this.cbxTalhão.Location = new System.Drawing.Point(95, 212);
            this.cbxTalhão.Name = "cbxTalhão";
            this.cbxTalhão.Size = new System.Drawing.Size(220, 21);
            this.cbxTalhão.SelectedIndexChanged += new System.EventHandler(this.cbxTalhão_SelectedIndexChanged);
            // 
            // btnAddTal
            // 
            this.btnAddTal.Enabled = false;
            this.btnAddTal.Location = new System.Drawing.Point(320, 210);
            this.btnAddTal.Name = "btnAddTal";
            this.btnAddTal.Size = new System.Drawing.Size(75, 23);
            this.btnAddTal.Text = "Incluir";
            // 
            // btnExcTal
            // 
            this.btnExcTal.Enabled = false;
            this.btnExcTal.Location = new System.Drawing.Point(400, 210);
            this.btnExcTal.Name = "btnExcTal";
            this.btnExcTal.Size = new System.Drawing.Size(75, 23);
            this.btnExcTal.Text = "Excluir";
            this.btnExcTal.Click += new System.EventHandler(this.btnExcTal_Click);
            // 
            // ckbSegmenta
            // 
            this.ckbSegmenta.Location = new System.Drawing.Point(12, 245);
            this.ckbSegmenta.Name = "ckbSegmenta";
            this.ckbSegmenta.Size = new System.Drawing.Size(200, 20);
            this.ckbSegmenta.Text = "Segmentar curvas";
            // 
            // btnExportar
            // 
            this.btnExportar.Enabled = false;
            this.btnExportar.Location = new System.Drawing.Point(400, 243);
            this.btnExportar.Name = "btnExportar";
            this.btnExportar.Size = new System.Drawing.Size(75, 23);
            this.btnExportar.Text = "Exportar";
            this.btnExportar.Click += new System.EventHandler(this.btnExportar_Click);
            // 
            // btnCurvas
            // 
            this.btnCurvas.Location = new System.Drawing.Point(320, 243);
            this.btnCurvas.Name = "btnCurvas";
            this.btnCurvas.Size = new System.Drawing.Size(75, 23);
            this.btnCurvas.Text = "Curvas";
            this.btnCurvas.Click += new System.EventHandler(this.btnCurvas_Click);
            // 
            // pbrExport
            // 
            this.pbrExport.Location = new System.Drawing.Point(12, 275);
            this.pbrExport.Name = "pbrExport";
            this.pbrExport.Size = new System.Drawing.Size(463, 23);
            // 
            // bgw
            // 
            this.bgw.WorkerSupportsCancellation = true;
            this.bgw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgw_DoWork);
            // 
            // frmExportar
            // 
            this.ClientSize = new System.Drawing.Size(487, 310);
            this.Controls.Add(this.lblCaminho);
            this.Controls.Add(this.txtCaminho);
            this.Controls.Add(this.btnAbrir);
            this.Controls.Add(this.lblPerfil);
            this.Controls.Add(this.txtPerfil);
            this.Controls.Add(this.gbMonitor);
            this.Controls.Add(this.lblSetup);
            this.Controls.Add(this.cbxSetup);
            this.Controls.Add(this.btnLer);
            this.Controls.Add(this.cbxCliente);
            this.Controls.Add(this.btnExcCli);
            this.Controls.Add(this.cbxFazenda);
            this.Controls.Add(this.btnAddFaz);
            this.Controls.Add(this.btnExcFaz);
            this.Controls.Add(this.cbxTalhão);
            this.Controls.Add(this.btnAddTal);
            this.Controls.Add(this.btnExcTal);
            this.Controls.Add(this.ckbSegmenta);
            this.Controls.Add(this.btnExportar);
            this.Controls.Add(this.btnCurvas);
            this.Controls.Add(this.pbrExport);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "frmExportar";
            this.Text = "ExportaDados";
            this.gbMonitor.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
