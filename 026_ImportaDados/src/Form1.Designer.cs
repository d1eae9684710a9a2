using RallaRia.VALVIDEX;
using RallaRia.VALVIDEX.DataModels;
using RallaRia.VALVIDEX.EICDBDataMap;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Shared;
using RallaRia.VALVIDEX.SpatialTools;
using RallaRia.RepresentationSystem;
using Ookii.Dialogs.WinForms;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO.Compression;
using System.Windows.Forms;
using PointS = DotSpatial.Topology.Coordinate;


namespace ImportaDados
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Builds the form's controls; Esc triggers btnSair through CancelButton, and distLimite
        /// accepts at most two characters, starting at 24 metres.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.btnImport = new System.Windows.Forms.Button();
            this.gb2 = new System.Windows.Forms.GroupBox();
            this.rdbPoligono = new System.Windows.Forms.RadioButton();
            this.rdbLinha = new System.Windows.Forms.RadioButton();
            this.rdbPonto = new System.Windows.Forms.RadioButton();
            this.btnSair = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.pbrImport = new System.Windows.Forms.ProgressBar();
            this.lblStatus = new System.Windows.Forms.Label();
            this.gb5 = new System.Windows.Forms.GroupBox();
            this.lsbDisponiveis = new System.Windows.Forms.ListBox();
            this.gb6 = new System.Windows.Forms.GroupBox();
            this.lsbPexportar = new System.Windows.Forms.ListBox();
            this.btnDireita = new System.Windows.Forms.Button();
            this.btnEsquerda = new System.Windows.Forms.Button();
            this.btnAbrir = new System.Windows.Forms.Button();
            this.txtCaminho = new System.Windows.Forms.TextBox();
            this.lbFolder = new System.Windows.Forms.Label();
            this.lbPerfil = new System.Windows.Forms.Label();
            this.cbxPerfil = new System.Windows.Forms.ComboBox();
            this.gb3 = new System.Windows.Forms.GroupBox();
            this.rdbGS = new System.Windows.Forms.RadioButton();
            this.rdbImp = new System.Windows.Forms.RadioButton();
            this.rdbTrator = new System.Windows.Forms.RadioButton();
            this.gb4 = new System.Windows.Forms.GroupBox();
            this.rdbZ = new System.Windows.Forms.RadioButton();
            this.rdbCompleto = new System.Windows.Forms.RadioButton();
            this.ckbElev = new System.Windows.Forms.CheckBox();
            this.ckbSurface = new System.Windows.Forms.CheckBox();
            this.gb1 = new System.Windows.Forms.GroupBox();
            this.rdbABCurve = new System.Windows.Forms.RadioButton();
            this.rdbABLine = new System.Windows.Forms.RadioButton();
            this.rdbCTL = new System.Windows.Forms.RadioButton();
            this.rdbSWM = new System.Windows.Forms.RadioButton();
            this.rdbGuidance = new System.Windows.Forms.RadioButton();
            this.distLimite = new System.Windows.Forms.TextBox();
            this.lbLimite = new System.Windows.Forms.Label();
            this.lbUnidade = new System.Windows.Forms.Label();
            this.lbVersao = new System.Windows.Forms.Label();
            this.bgw = new System.ComponentModel.BackgroundWorker();
            this.btnStop = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.cbxCota = new System.Windows.Forms.ComboBox();
            this.ckbFlags = new System.Windows.Forms.CheckBox();
            this.btnAplicacoes = new System.Windows.Forms.Button();
            this.treeViewChem = new System.Windows.Forms.TreeView();
            this.gb7 = new System.Windows.Forms.GroupBox();
            this.rdbGS3 = new System.Windows.Forms.RadioButton();
            this.rdbGS2 = new System.Windows.Forms.RadioButton();
            this.gb2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.gb5.SuspendLayout();
            this.gb6.SuspendLayout();
            this.gb3.SuspendLayout();
            this.gb4.SuspendLayout();
            this.gb1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnImport
            // 
            this.btnImport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnImport.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnImport.Location = new System.Drawing.Point(197, 681);
            this.btnImport.Margin = new System.Windows.Forms.Padding(4);
            this.btnImport.Name = "btnImport";
            this.btnImport.Size = new System.Drawing.Size(133, 28);
            this.btnImport.TabIndex = 2;
            this.btnImport.Text = "Ler Cartão";
            this.btnImport.UseVisualStyleBackColor = true;
            this.btnImport.Click += new System.EventHandler(this.btnImport_Click);
            // 
            // gb2
            // 
            this.gb2.Controls.Add(this.rdbPoligono);
            this.gb2.Controls.Add(this.rdbLinha);
            this.gb2.Controls.Add(this.rdbPonto);
            this.gb2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb2.Location = new System.Drawing.Point(380, 170);
            this.gb2.Margin = new System.Windows.Forms.Padding(4);
            this.gb2.Name = "gb2";
            this.gb2.Padding = new System.Windows.Forms.Padding(4);
            this.gb2.Size = new System.Drawing.Size(403, 52);
            this.gb2.TabIndex = 3;
            this.gb2.TabStop = false;
            this.gb2.Text = "Importar dados como";
            // 
            // rdbPoligono
            // 
            this.rdbPoligono.AutoSize = true;
            this.rdbPoligono.Enabled = false;
            this.rdbPoligono.Location = new System.Drawing.Point(288, 23);
            this.rdbPoligono.Margin = new System.Windows.Forms.Padding(4);
            this.rdbPoligono.Name = "rdbPoligono";
            this.rdbPoligono.Size = new System.Drawing.Size(94, 21);
            this.rdbPoligono.TabIndex = 2;
            this.rdbPoligono.TabStop = true;
            this.rdbPoligono.Text = "Coverage ";
            this.rdbPoligono.UseVisualStyleBackColor = true;
            this.rdbPoligono.Visible = false;
            // 
            // rdbLinha
            // 
            this.rdbLinha.AutoSize = true;
            this.rdbLinha.Location = new System.Drawing.Point(241, 23);
            this.rdbLinha.Margin = new System.Windows.Forms.Padding(4);
            this.rdbLinha.Name = "rdbLinha";
            this.rdbLinha.Size = new System.Drawing.Size(71, 21);
            this.rdbLinha.TabIndex = 1;
            this.rdbLinha.TabStop = true;
            this.rdbLinha.Text = "Linhas";
            this.rdbLinha.UseVisualStyleBackColor = true;
            this.rdbLinha.CheckedChanged += new System.EventHandler(this.rdbLinha_CheckedChanged);
            // 
            // rdbPonto
            // 
            this.rdbPonto.AutoSize = true;
            this.rdbPonto.Location = new System.Drawing.Point(79, 23);
            this.rdbPonto.Margin = new System.Windows.Forms.Padding(4);
            this.rdbPonto.Name = "rdbPonto";
            this.rdbPonto.Size = new System.Drawing.Size(73, 21);
            this.rdbPonto.TabIndex = 0;
            this.rdbPonto.TabStop = true;
            this.rdbPonto.Text = "Pontos";
            this.rdbPonto.UseVisualStyleBackColor = true;
            this.rdbPonto.CheckedChanged += new System.EventHandler(this.rdbPonto_CheckedChanged);
            // 
            // btnSair
            // 
            this.btnSair.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnSair.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnSair.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnSair.Location = new System.Drawing.Point(476, 681);
            this.btnSair.Margin = new System.Windows.Forms.Padding(4);
            this.btnSair.Name = "btnSair";
            this.btnSair.Size = new System.Drawing.Size(133, 28);
            this.btnSair.TabIndex = 12;
            this.btnSair.Text = "Sair";
            this.btnSair.UseVisualStyleBackColor = true;
            this.btnSair.Click += new System.EventHandler(this.btnSair_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(20, 119);
            this.pictureBox1.Margin = new System.Windows.Forms.Padding(4);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(339, 217);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabIndex = 13;
            this.pictureBox1.TabStop = false;
            // 
            // pbrImport
            // 
            this.pbrImport.Location = new System.Drawing.Point(20, 394);
            this.pbrImport.Margin = new System.Windows.Forms.Padding(4);
            this.pbrImport.Name = "pbrImport";
            this.pbrImport.Size = new System.Drawing.Size(763, 28);
            this.pbrImport.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.pbrImport.TabIndex = 14;
            // 
            // lblStatus
            // 
            this.lblStatus.AutoSize = true;
            this.lblStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.lblStatus.Location = new System.Drawing.Point(16, 362);
            this.lblStatus.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(36, 17);
            this.lblStatus.TabIndex = 15;
            this.lblStatus.Text = "       ";
            // 
            // gb5
            // 
            this.gb5.Controls.Add(this.lsbDisponiveis);
            this.gb5.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb5.Location = new System.Drawing.Point(20, 436);
            this.gb5.Margin = new System.Windows.Forms.Padding(4);
            this.gb5.Name = "gb5";
            this.gb5.Padding = new System.Windows.Forms.Padding(4);
            this.gb5.Size = new System.Drawing.Size(357, 223);
            this.gb5.TabIndex = 17;
            this.gb5.TabStop = false;
            this.gb5.Text = "Disponíveis em cartão";
            // 
            // lsbDisponiveis
            // 
            this.lsbDisponiveis.FormattingEnabled = true;
            this.lsbDisponiveis.HorizontalScrollbar = true;
            this.lsbDisponiveis.ItemHeight = 17;
            this.lsbDisponiveis.Location = new System.Drawing.Point(15, 28);
            this.lsbDisponiveis.Margin = new System.Windows.Forms.Padding(4);
            this.lsbDisponiveis.Name = "lsbDisponiveis";
            this.lsbDisponiveis.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.lsbDisponiveis.Size = new System.Drawing.Size(325, 157);
            this.lsbDisponiveis.TabIndex = 0;
            // 
            // gb6
            // 
            this.gb6.Controls.Add(this.lsbPexportar);
            this.gb6.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb6.Location = new System.Drawing.Point(425, 436);
            this.gb6.Margin = new System.Windows.Forms.Padding(4);
            this.gb6.Name = "gb6";
            this.gb6.Padding = new System.Windows.Forms.Padding(4);
            this.gb6.Size = new System.Drawing.Size(357, 223);
            this.gb6.TabIndex = 18;
            this.gb6.TabStop = false;
            this.gb6.Text = "Para Importar";
            // 
            // lsbPexportar
            // 
            this.lsbPexportar.FormattingEnabled = true;
            this.lsbPexportar.HorizontalScrollbar = true;
            this.lsbPexportar.ItemHeight = 17;
            this.lsbPexportar.Location = new System.Drawing.Point(15, 28);
            this.lsbPexportar.Margin = new System.Windows.Forms.Padding(4);
            this.lsbPexportar.Name = "lsbPexportar";
            this.lsbPexportar.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.lsbPexportar.Size = new System.Drawing.Size(325, 157);
            this.lsbPexportar.TabIndex = 1;
            // 
            // btnDireita
            // 
            this.btnDireita.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnDireita.Location = new System.Drawing.Point(385, 513);
            this.btnDireita.Margin = new System.Windows.Forms.Padding(4);
            this.btnDireita.Name = "btnDireita";
            this.btnDireita.Size = new System.Drawing.Size(31, 28);
            this.btnDireita.TabIndex = 19;
            this.btnDireita.Text = "►";
            this.btnDireita.UseVisualStyleBackColor = true;
            this.btnDireita.Click += new System.EventHandler(this.btnDireita_Click);
            // 
            // btnEsquerda
            // 
            this.btnEsquerda.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnEsquerda.Location = new System.Drawing.Point(385, 560);
            this.btnEsquerda.Margin = new System.Windows.Forms.Padding(4);
            this.btnEsquerda.Name = "btnEsquerda";
            this.btnEsquerda.Size = new System.Drawing.Size(31, 28);
            this.btnEsquerda.TabIndex = 20;
            this.btnEsquerda.Text = "◄";
            this.btnEsquerda.UseVisualStyleBackColor = true;
            this.btnEsquerda.Click += new System.EventHandler(this.btnEsquerda_Click);
            // 
            // btnAbrir
            // 
            this.btnAbrir.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnAbrir.Location = new System.Drawing.Point(740, 87);
            this.btnAbrir.Margin = new System.Windows.Forms.Padding(4);
            this.btnAbrir.Name = "btnAbrir";
            this.btnAbrir.Size = new System.Drawing.Size(43, 28);
            this.btnAbrir.TabIndex = 37;
            this.btnAbrir.Text = "...";
            this.btnAbrir.UseVisualStyleBackColor = true;
            this.btnAbrir.Click += new System.EventHandler(this.btnAbrir_Click);
            // 
            // txtCaminho
            // 
            this.txtCaminho.Enabled = false;
            this.txtCaminho.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.txtCaminho.Location = new System.Drawing.Point(439, 90);
            this.txtCaminho.Margin = new System.Windows.Forms.Padding(4);
            this.txtCaminho.Name = "txtCaminho";
            this.txtCaminho.Size = new System.Drawing.Size(292, 23);
            this.txtCaminho.TabIndex = 36;
            // 
            // lbFolder
            // 
            this.lbFolder.AutoSize = true;
            this.lbFolder.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.lbFolder.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lbFolder.Location = new System.Drawing.Point(376, 94);
            this.lbFolder.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbFolder.Name = "lbFolder";
            this.lbFolder.Size = new System.Drawing.Size(48, 17);
            this.lbFolder.TabIndex = 35;
            this.lbFolder.Text = "Pasta:";
            // 
            // lbPerfil
            // 
            this.lbPerfil.AutoSize = true;
            this.lbPerfil.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.lbPerfil.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lbPerfil.Location = new System.Drawing.Point(376, 137);
            this.lbPerfil.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbPerfil.Name = "lbPerfil";
            this.lbPerfil.Size = new System.Drawing.Size(44, 17);
            this.lbPerfil.TabIndex = 38;
            this.lbPerfil.Text = "Perfil:";
            // 
            // cbxPerfil
            // 
            this.cbxPerfil.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxPerfil.Enabled = false;
            this.cbxPerfil.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.cbxPerfil.FormattingEnabled = true;
            this.cbxPerfil.Items.AddRange(new object[] {
            "1",
            "2",
            "3"});
            this.cbxPerfil.Location = new System.Drawing.Point(439, 133);
            this.cbxPerfil.Margin = new System.Windows.Forms.Padding(4);
            this.cbxPerfil.Name = "cbxPerfil";
            this.cbxPerfil.Size = new System.Drawing.Size(343, 25);
            this.cbxPerfil.TabIndex = 39;
            this.cbxPerfil.DropDown += new System.EventHandler(this.cbxPerfil_DropDown);
            this.cbxPerfil.SelectedIndexChanged += new System.EventHandler(this.cbxPerfil_SelectedIndexChanged);
            this.cbxPerfil.DropDownClosed += new System.EventHandler(this.cbxPerfil_DropDownClosed);
            // 
            // gb3
            // 
            this.gb3.Controls.Add(this.rdbGS);
            this.gb3.Controls.Add(this.rdbImp);
            this.gb3.Controls.Add(this.rdbTrator);
            this.gb3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb3.Location = new System.Drawing.Point(380, 272);
            this.gb3.Margin = new System.Windows.Forms.Padding(4);
            this.gb3.Name = "gb3";
            this.gb3.Padding = new System.Windows.Forms.Padding(4);
            this.gb3.Size = new System.Drawing.Size(231, 106);
            this.gb3.TabIndex = 4;
            this.gb3.TabStop = false;
            this.gb3.Text = "Referência";
            // 
            // rdbGS
            // 
            this.rdbGS.AutoSize = true;
            this.rdbGS.Location = new System.Drawing.Point(27, 50);
            this.rdbGS.Margin = new System.Windows.Forms.Padding(4);
            this.rdbGS.Name = "rdbGS";
            this.rdbGS.Size = new System.Drawing.Size(167, 21);
            this.rdbGS.TabIndex = 0;
            this.rdbGS.TabStop = true;
            this.rdbGS.Text = "Implemento Calculado";
            this.rdbGS.UseVisualStyleBackColor = true;
            // 
            // rdbImp
            // 
            this.rdbImp.AutoSize = true;
            this.rdbImp.Location = new System.Drawing.Point(27, 79);
            this.rdbImp.Margin = new System.Windows.Forms.Padding(4);
            this.rdbImp.Name = "rdbImp";
            this.rdbImp.Size = new System.Drawing.Size(175, 21);
            this.rdbImp.TabIndex = 2;
            this.rdbImp.TabStop = true;
            this.rdbImp.Text = "Posição do Implemento";
            this.rdbImp.UseVisualStyleBackColor = true;
            // 
            // rdbTrator
            // 
            this.rdbTrator.AutoSize = true;
            this.rdbTrator.Location = new System.Drawing.Point(27, 22);
            this.rdbTrator.Margin = new System.Windows.Forms.Padding(4);
            this.rdbTrator.Name = "rdbTrator";
            this.rdbTrator.Size = new System.Drawing.Size(142, 21);
            this.rdbTrator.TabIndex = 1;
            this.rdbTrator.TabStop = true;
            this.rdbTrator.Text = "Posição do Trator";
            this.rdbTrator.UseVisualStyleBackColor = true;
            // 
            // gb4
            // 
            this.gb4.Controls.Add(this.rdbZ);
            this.gb4.Controls.Add(this.rdbCompleto);
            this.gb4.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb4.Location = new System.Drawing.Point(619, 272);
            this.gb4.Margin = new System.Windows.Forms.Padding(4);
            this.gb4.Name = "gb4";
            this.gb4.Padding = new System.Windows.Forms.Padding(4);
            this.gb4.Size = new System.Drawing.Size(164, 80);
            this.gb4.TabIndex = 40;
            this.gb4.TabStop = false;
            this.gb4.Text = "Atributos";
            // 
            // rdbZ
            // 
            this.rdbZ.AutoSize = true;
            this.rdbZ.Location = new System.Drawing.Point(25, 50);
            this.rdbZ.Margin = new System.Windows.Forms.Padding(4);
            this.rdbZ.Name = "rdbZ";
            this.rdbZ.Size = new System.Drawing.Size(104, 21);
            this.rdbZ.TabIndex = 4;
            this.rdbZ.TabStop = true;
            this.rdbZ.Text = "Simplificado";
            this.rdbZ.UseVisualStyleBackColor = true;
            // 
            // rdbCompleto
            // 
            this.rdbCompleto.AutoSize = true;
            this.rdbCompleto.Location = new System.Drawing.Point(25, 22);
            this.rdbCompleto.Margin = new System.Windows.Forms.Padding(4);
            this.rdbCompleto.Name = "rdbCompleto";
            this.rdbCompleto.Size = new System.Drawing.Size(88, 21);
            this.rdbCompleto.TabIndex = 3;
            this.rdbCompleto.TabStop = true;
            this.rdbCompleto.Text = "Completo";
            this.rdbCompleto.UseVisualStyleBackColor = true;
            // 
            // ckbElev
            // 
            this.ckbElev.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.ckbElev.AutoSize = true;
            this.ckbElev.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.ckbElev.Location = new System.Drawing.Point(-1, 662);
            this.ckbElev.Margin = new System.Windows.Forms.Padding(4);
            this.ckbElev.Name = "ckbElev";
            this.ckbElev.Size = new System.Drawing.Size(113, 21);
            this.ckbElev.TabIndex = 41;
            this.ckbElev.Text = "Aplicar Tema";
            this.ckbElev.UseVisualStyleBackColor = true;
            this.ckbElev.Visible = false;
            this.ckbElev.CheckedChanged += new System.EventHandler(this.ckbElev_CheckedChanged);
            // 
            // ckbSurface
            // 
            this.ckbSurface.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.ckbSurface.AutoSize = true;
            this.ckbSurface.Enabled = false;
            this.ckbSurface.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.ckbSurface.Location = new System.Drawing.Point(205, 662);
            this.ckbSurface.Margin = new System.Windows.Forms.Padding(4);
            this.ckbSurface.Name = "ckbSurface";
            this.ckbSurface.Size = new System.Drawing.Size(134, 21);
            this.ckbSurface.TabIndex = 42;
            this.ckbSurface.Text = "Gerar Superfície";
            this.ckbSurface.UseVisualStyleBackColor = true;
            this.ckbSurface.Visible = false;
            // 
            // gb1
            // 
            this.gb1.Controls.Add(this.rdbABCurve);
            this.gb1.Controls.Add(this.rdbABLine);
            this.gb1.Controls.Add(this.rdbCTL);
            this.gb1.Controls.Add(this.rdbSWM);
            this.gb1.Controls.Add(this.rdbGuidance);
            this.gb1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb1.Location = new System.Drawing.Point(20, 31);
            this.gb1.Margin = new System.Windows.Forms.Padding(4);
            this.gb1.Name = "gb1";
            this.gb1.Padding = new System.Windows.Forms.Padding(4);
            this.gb1.Size = new System.Drawing.Size(763, 52);
            this.gb1.TabIndex = 43;
            this.gb1.TabStop = false;
            this.gb1.Text = "Tipo dos Dados no cartão";
            // 
            // rdbABCurve
            // 
            this.rdbABCurve.AutoSize = true;
            this.rdbABCurve.Enabled = false;
            this.rdbABCurve.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rdbABCurve.Location = new System.Drawing.Point(289, 20);
            this.rdbABCurve.Margin = new System.Windows.Forms.Padding(4);
            this.rdbABCurve.Name = "rdbABCurve";
            this.rdbABCurve.Size = new System.Drawing.Size(88, 21);
            this.rdbABCurve.TabIndex = 52;
            this.rdbABCurve.Text = "Curva AB";
            this.rdbABCurve.UseVisualStyleBackColor = true;
            this.rdbABCurve.CheckedChanged += new System.EventHandler(this.rdbABCurve_CheckedChanged);
            // 
            // rdbABLine
            // 
            this.rdbABLine.AutoSize = true;
            this.rdbABLine.Enabled = false;
            this.rdbABLine.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rdbABLine.Location = new System.Drawing.Point(119, 20);
            this.rdbABLine.Margin = new System.Windows.Forms.Padding(4);
            this.rdbABLine.Name = "rdbABLine";
            this.rdbABLine.Size = new System.Drawing.Size(160, 21);
            this.rdbABLine.TabIndex = 51;
            this.rdbABLine.Text = "Reta AB (Pista Reta)";
            this.rdbABLine.UseVisualStyleBackColor = true;
            this.rdbABLine.CheckedChanged += new System.EventHandler(this.rdbAB_CheckedChanged);
            // 
            // rdbCTL
            // 
            this.rdbCTL.AutoSize = true;
            this.rdbCTL.Enabled = false;
            this.rdbCTL.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rdbCTL.Location = new System.Drawing.Point(392, 20);
            this.rdbCTL.Margin = new System.Windows.Forms.Padding(4);
            this.rdbCTL.Name = "rdbCTL";
            this.rdbCTL.Size = new System.Drawing.Size(133, 21);
            this.rdbCTL.TabIndex = 2;
            this.rdbCTL.Text = "Curva Adaptável";
            this.rdbCTL.UseVisualStyleBackColor = true;
            this.rdbCTL.CheckedChanged += new System.EventHandler(this.rdbCTL_CheckedChanged);
            // 
            // rdbSWM
            // 
            this.rdbSWM.AutoSize = true;
            this.rdbSWM.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rdbSWM.Location = new System.Drawing.Point(539, 20);
            this.rdbSWM.Margin = new System.Windows.Forms.Padding(4);
            this.rdbSWM.Name = "rdbSWM";
            this.rdbSWM.Size = new System.Drawing.Size(206, 21);
            this.rdbSWM.TabIndex = 1;
            this.rdbSWM.Text = "Surface Water Management";
            this.rdbSWM.UseVisualStyleBackColor = true;
            this.rdbSWM.CheckedChanged += new System.EventHandler(this.rdbSWM_CheckedChanged);
            // 
            // rdbGuidance
            // 
            this.rdbGuidance.AutoSize = true;
            this.rdbGuidance.Enabled = false;
            this.rdbGuidance.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.rdbGuidance.Location = new System.Drawing.Point(16, 20);
            this.rdbGuidance.Margin = new System.Windows.Forms.Padding(4);
            this.rdbGuidance.Name = "rdbGuidance";
            this.rdbGuidance.Size = new System.Drawing.Size(90, 21);
            this.rdbGuidance.TabIndex = 0;
            this.rdbGuidance.Text = "Guidance";
            this.rdbGuidance.UseVisualStyleBackColor = true;
            this.rdbGuidance.CheckedChanged += new System.EventHandler(this.rdbGuidance_CheckedChanged);
            // 
            // distLimite
            // 
            this.distLimite.Enabled = false;
            this.distLimite.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.distLimite.Location = new System.Drawing.Point(667, 235);
            this.distLimite.Margin = new System.Windows.Forms.Padding(4);
            this.distLimite.MaxLength = 2;
            this.distLimite.Name = "distLimite";
            this.distLimite.Size = new System.Drawing.Size(52, 23);
            this.distLimite.TabIndex = 46;
            this.distLimite.Text = "24";
            this.distLimite.TextChanged += new System.EventHandler(this.distLimite_TextChanged);
            // 
            // lbLimite
            // 
            this.lbLimite.AutoSize = true;
            this.lbLimite.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.lbLimite.Location = new System.Drawing.Point(376, 239);
            this.lbLimite.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbLimite.Name = "lbLimite";
            this.lbLimite.Size = new System.Drawing.Size(274, 17);
            this.lbLimite.TabIndex = 47;
            this.lbLimite.Text = "Distância Limite de Conexão entre pontos:";
            // 
            // lbUnidade
            // 
            this.lbUnidade.AutoSize = true;
            this.lbUnidade.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.lbUnidade.Location = new System.Drawing.Point(732, 239);
            this.lbUnidade.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbUnidade.Name = "lbUnidade";
            this.lbUnidade.Size = new System.Drawing.Size(51, 17);
            this.lbUnidade.TabIndex = 48;
            this.lbUnidade.Text = "metros";
            // 
            // lbVersao
            // 
            this.lbVersao.AutoSize = true;
            this.lbVersao.Font = new System.Drawing.Font("Microsoft Sans Serif", 7F);
            this.lbVersao.Location = new System.Drawing.Point(12, 9);
            this.lbVersao.Name = "lbVersao";
            this.lbVersao.Size = new System.Drawing.Size(48, 15);
            this.lbVersao.TabIndex = 49;
            this.lbVersao.Text = "Versão:";
            // 
            // bgw
            // 
            this.bgw.WorkerReportsProgress = true;
            this.bgw.WorkerSupportsCancellation = true;
            this.bgw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgw_DoWork);
            this.bgw.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgw_RunWorkerCompleted);
            // 
            // btnStop
            // 
            this.btnStop.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnStop.Enabled = false;
            this.btnStop.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnStop.Location = new System.Drawing.Point(337, 681);
            this.btnStop.Margin = new System.Windows.Forms.Padding(4);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(133, 28);
            this.btnStop.TabIndex = 50;
            this.btnStop.Text = "Interromper";
            this.btnStop.UseVisualStyleBackColor = true;
            this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
            // 
            // label2
            // 
            this.label2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.label2.ForeColor = System.Drawing.SystemColors.ControlText;
            this.label2.Location = new System.Drawing.Point(-3, 699);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(48, 17);
            this.label2.TabIndex = 45;
            this.label2.Text = "Tema:";
            this.label2.Visible = false;
            // 
            // cbxCota
            // 
            this.cbxCota.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.cbxCota.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxCota.Enabled = false;
            this.cbxCota.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.cbxCota.FormattingEnabled = true;
            this.cbxCota.Items.AddRange(new object[] {
            "Elevação",
            "Delta",
            "Erro Horizontal de GPS",
            "Erro Vertical de GPS",
            "Umidade do Ar",
            "Temperatura do Ar",
            "Velocidade do Vento",
            "Temperatura do Solo",
            "Velocidade do Veículo",
            "Consumo de Combustível",
            "Umidade da Colheita",
            "Peso Úmido da Colheita",
            "Rendimento"});
            this.cbxCota.Location = new System.Drawing.Point(55, 695);
            this.cbxCota.Margin = new System.Windows.Forms.Padding(4);
            this.cbxCota.Name = "cbxCota";
            this.cbxCota.Size = new System.Drawing.Size(281, 25);
            this.cbxCota.TabIndex = 44;
            this.cbxCota.Visible = false;
            // 
            // ckbFlags
            // 
            this.ckbFlags.AutoSize = true;
            this.ckbFlags.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.ckbFlags.Location = new System.Drawing.Point(619, 357);
            this.ckbFlags.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.ckbFlags.Name = "ckbFlags";
            this.ckbFlags.Size = new System.Drawing.Size(168, 21);
            this.ckbFlags.TabIndex = 51;
            this.ckbFlags.Text = "Trazer Flags / Marcos";
            this.ckbFlags.UseVisualStyleBackColor = true;
            // 
            // btnAplicacoes
            // 
            this.btnAplicacoes.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnAplicacoes.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.btnAplicacoes.Location = new System.Drawing.Point(918, 622);
            this.btnAplicacoes.Margin = new System.Windows.Forms.Padding(4);
            this.btnAplicacoes.Name = "btnAplicacoes";
            this.btnAplicacoes.Size = new System.Drawing.Size(137, 28);
            this.btnAplicacoes.TabIndex = 52;
            this.btnAplicacoes.Text = "Listar Aplicações";
            this.btnAplicacoes.UseVisualStyleBackColor = true;
            this.btnAplicacoes.Click += new System.EventHandler(this.btnAplicacoes_Click);
            // 
            // treeViewChem
            // 
            this.treeViewChem.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.treeViewChem.CheckBoxes = true;
            this.treeViewChem.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.75F);
            this.treeViewChem.FullRowSelect = true;
            this.treeViewChem.HotTracking = true;
            this.treeViewChem.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.treeViewChem.Indent = 12;
            this.treeViewChem.Location = new System.Drawing.Point(824, 54);
            this.treeViewChem.Margin = new System.Windows.Forms.Padding(4);
            this.treeViewChem.Name = "treeViewChem";
            this.treeViewChem.Size = new System.Drawing.Size(325, 560);
            this.treeViewChem.TabIndex = 55;
            // 
            // gb7
            // 
            this.gb7.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gb7.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F);
            this.gb7.Location = new System.Drawing.Point(808, 31);
            this.gb7.Margin = new System.Windows.Forms.Padding(4);
            this.gb7.Name = "gb7";
            this.gb7.Padding = new System.Windows.Forms.Padding(4);
            this.gb7.Size = new System.Drawing.Size(359, 628);
            this.gb7.TabIndex = 56;
            this.gb7.TabStop = false;
            this.gb7.Text = "Aplicações: Fungicida / Herbicida / Inseticida / etc";
            // 
            // rdbGS3
            // 
            this.rdbGS3.AutoSize = true;
            this.rdbGS3.Location = new System.Drawing.Point(412, 13);
            this.rdbGS3.Name = "rdbGS3";
            this.rdbGS3.Size = new System.Drawing.Size(54, 20);
            this.rdbGS3.TabIndex = 57;
            this.rdbGS3.TabStop = true;
            this.rdbGS3.Text = "GS3";
            this.rdbGS3.UseVisualStyleBackColor = true;
            // 
            // rdbGS2
            // 
            this.rdbGS2.AutoSize = true;
            this.rdbGS2.Location = new System.Drawing.Point(491, 13);
            this.rdbGS2.Name = "rdbGS2";
            this.rdbGS2.Size = new System.Drawing.Size(54, 20);
            this.rdbGS2.TabIndex = 57;
            this.rdbGS2.TabStop = true;
            this.rdbGS2.Text = "GS2";
            this.rdbGS2.UseVisualStyleBackColor = true;
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnSair;
            this.ClientSize = new System.Drawing.Size(1187, 735);
            this.Controls.Add(this.rdbGS2);
            this.Controls.Add(this.rdbGS3);
            this.Controls.Add(this.treeViewChem);
            this.Controls.Add(this.btnAplicacoes);
            this.Controls.Add(this.ckbFlags);
            this.Controls.Add(this.btnStop);
            this.Controls.Add(this.lbVersao);
            this.Controls.Add(this.lbUnidade);
            this.Controls.Add(this.lbLimite);
            this.Controls.Add(this.distLimite);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.gb1);
            this.Controls.Add(this.ckbSurface);
            this.Controls.Add(this.ckbElev);
            this.Controls.Add(this.gb4);
            this.Controls.Add(this.gb3);
            this.Controls.Add(this.cbxPerfil);
            this.Controls.Add(this.lbPerfil);
            this.Controls.Add(this.btnAbrir);
            this.Controls.Add(this.txtCaminho);
            this.Controls.Add(this.lbFolder);
            this.Controls.Add(this.btnEsquerda);
            this.Controls.Add(this.btnDireita);
            this.Controls.Add(this.gb6);
            this.Controls.Add(this.gb5);
            this.Controls.Add(this.lblStatus);
            this.Controls.Add(this.pbrImport);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.btnSair);
            this.Controls.Add(this.gb2);
            this.Controls.Add(this.btnImport);
            this.Controls.Add(this.gb7);
            this.Controls.Add(this.cbxCota);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Leitura de Cartão";
            this.gb2.ResumeLayout(false);
            this.gb2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.gb5.ResumeLayout(false);
            this.gb6.ResumeLayout(false);
            this.gb3.ResumeLayout(false);
            this.gb3.PerformLayout();
            this.gb4.ResumeLayout(false);
            this.gb4.PerformLayout();
            this.gb1.ResumeLayout(false);
            this.gb1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
