namespace AGE
{
    partial class FURROWS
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FURROWS));
            this.nrEspCurvas = new System.Windows.Forms.NumericUpDown();
            this.label1 = new System.Windows.Forms.Label();
            this.btnSair = new System.Windows.Forms.Button();
            this.grpCroplines = new System.Windows.Forms.GroupBox();
            this.nrEspac = new System.Windows.Forms.NumericUpDown();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.nrLinhas = new System.Windows.Forms.NumericUpDown();
            this.grpGuidelines = new System.Windows.Forms.GroupBox();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.rbGC = new System.Windows.Forms.RadioButton();
            this.rbC = new System.Windows.Forms.RadioButton();
            this.rbG = new System.Windows.Forms.RadioButton();
            this.grpPredef = new System.Windows.Forms.GroupBox();
            this.btnTornar = new System.Windows.Forms.Button();
            this.btnCarregar = new System.Windows.Forms.Button();
            this.btnSalvar = new System.Windows.Forms.Button();
            this.grpHead = new System.Windows.Forms.GroupBox();
            this.pctHead = new System.Windows.Forms.PictureBox();
            this.lblPassadas = new System.Windows.Forms.Label();
            this.nrPassadas = new System.Windows.Forms.NumericUpDown();
            this.btnDentro = new System.Windows.Forms.Button();
            this.btnFora = new System.Windows.Forms.Button();
            this.grpLinhas = new System.Windows.Forms.GroupBox();
            this.pctInternas = new System.Windows.Forms.PictureBox();
            this.btnCriar = new System.Windows.Forms.Button();
            this.pctLinhas = new System.Windows.Forms.PictureBox();
            this.btnSelecionar = new System.Windows.Forms.Button();
            this.nrVertices = new System.Windows.Forms.NumericUpDown();
            this.chkVertices = new System.Windows.Forms.CheckBox();
            this.chkRound = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.nrEspCurvas)).BeginInit();
            this.grpCroplines.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nrEspac)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nrLinhas)).BeginInit();
            this.grpGuidelines.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.grpPredef.SuspendLayout();
            this.grpHead.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pctHead)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nrPassadas)).BeginInit();
            this.grpLinhas.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pctInternas)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctLinhas)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nrVertices)).BeginInit();
            this.SuspendLayout();
            // 
            // nrEspCurvas
            // 
            this.nrEspCurvas.DecimalPlaces = 4;
            this.nrEspCurvas.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.nrEspCurvas.Increment = new decimal(new int[] { 1, 0, 0, 65536 });
            this.nrEspCurvas.Location = new System.Drawing.Point(173, 50);
            this.nrEspCurvas.Minimum = new decimal(new int[] { 1, 0, 0, 65536 });
            this.nrEspCurvas.Name = "nrEspCurvas";
            this.nrEspCurvas.Size = new System.Drawing.Size(96, 28);
            this.nrEspCurvas.TabIndex = 0;
            this.nrEspCurvas.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.nrEspCurvas.Value = new decimal(new int[] { 3, 0, 0, 0 });
            this.nrEspCurvas.ValueChanged += new System.EventHandler(this.nrEspCurvas_ValueChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(17, 52);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(150, 22);
            this.label1.TabIndex = 1;
            this.label1.Text = "Espaçamento (m)";
            // 
            // btnSair
            // 
            this.btnSair.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSair.Location = new System.Drawing.Point(782, 464);
            this.btnSair.Name = "btnSair";
            this.btnSair.Size = new System.Drawing.Size(129, 42);
            this.btnSair.TabIndex = 5;
            this.btnSair.Text = "Sair";
            this.btnSair.UseVisualStyleBackColor = true;
            this.btnSair.Click += new System.EventHandler(this.button2_Click);
            // 
            // grpCroplines
            // 
            this.grpCroplines.Controls.Add(this.nrEspac);
            this.grpCroplines.Controls.Add(this.label2);
            this.grpCroplines.Controls.Add(this.label3);
            this.grpCroplines.Controls.Add(this.nrLinhas);
            this.grpCroplines.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grpCroplines.Location = new System.Drawing.Point(639, 187);
            this.grpCroplines.Name = "grpCroplines";
            this.grpCroplines.Size = new System.Drawing.Size(272, 112);
            this.grpCroplines.TabIndex = 8;
            this.grpCroplines.TabStop = false;
            this.grpCroplines.Text = "Linhas de Plantio";
            // 
            // nrEspac
            // 
            this.nrEspac.DecimalPlaces = 4;
            this.nrEspac.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.nrEspac.Location = new System.Drawing.Point(173, 67);
            this.nrEspac.Minimum = new decimal(new int[] { 1, 0, 0, 65536 });
            this.nrEspac.Name = "nrEspac";
            this.nrEspac.Size = new System.Drawing.Size(96, 28);
            this.nrEspac.TabIndex = 0;
            this.nrEspac.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.nrEspac.Value = new decimal(new int[] { 5, 0, 0, 65536 });
            this.nrEspac.ValueChanged += new System.EventHandler(this.nrEspac_ValueChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(17, 69);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(150, 22);
            this.label2.TabIndex = 1;
            this.label2.Text = "Espaçamento (m)";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(17, 35);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(103, 22);
            this.label3.TabIndex = 2;
            this.label3.Text = "Quantidade";
            // 
            // nrLinhas
            // 
            this.nrLinhas.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.nrLinhas.Location = new System.Drawing.Point(173, 33);
            this.nrLinhas.Minimum = new decimal(new int[] { 2, 0, 0, 0 });
            this.nrLinhas.Name = "nrLinhas";
            this.nrLinhas.Size = new System.Drawing.Size(96, 28);
            this.nrLinhas.TabIndex = 3;
            this.nrLinhas.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.nrLinhas.Value = new decimal(new int[] { 2, 0, 0, 0 });
            this.nrLinhas.ValueChanged += new System.EventHandler(this.nrLinhas_ValueChanged);
            // 
            // grpGuidelines
            // 
            this.grpGuidelines.Controls.Add(this.nrEspCurvas);
            this.grpGuidelines.Controls.Add(this.label1);
            this.grpGuidelines.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grpGuidelines.Location = new System.Drawing.Point(348, 187);
            this.grpGuidelines.Name = "grpGuidelines";
            this.grpGuidelines.Size = new System.Drawing.Size(285, 112);
            this.grpGuidelines.TabIndex = 9;
            this.grpGuidelines.TabStop = false;
            this.grpGuidelines.Text = "Linhas Guias";
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.rbGC);
            this.groupBox3.Controls.Add(this.rbC);
            this.groupBox3.Controls.Add(this.rbG);
            this.groupBox3.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.groupBox3.Location = new System.Drawing.Point(348, 104);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(563, 68);
            this.groupBox3.TabIndex = 10;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Linhas a serem criadas";
            this.groupBox3.Enter += new System.EventHandler(this.groupBox3_Enter);
            // 
            // rbGC
            // 
            this.rbGC.AutoSize = true;
            this.rbGC.Location = new System.Drawing.Point(202, 29);
            this.rbGC.Name = "rbGC";
            this.rbGC.Size = new System.Drawing.Size(154, 26);
            this.rbGC.TabIndex = 2;
            this.rbGC.Text = "Guias + Plantio";
            this.rbGC.UseVisualStyleBackColor = true;
            this.rbGC.CheckedChanged += new System.EventHandler(this.radioButton3_CheckedChanged);
            // 
            // rbC
            // 
            this.rbC.AutoSize = true;
            this.rbC.Location = new System.Drawing.Point(382, 29);
            this.rbC.Name = "rbC";
            this.rbC.Size = new System.Drawing.Size(162, 26);
            this.rbC.TabIndex = 1;
            this.rbC.Text = "Somente Plantio";
            this.rbC.UseVisualStyleBackColor = true;
            this.rbC.CheckedChanged += new System.EventHandler(this.radioButton2_CheckedChanged);
            // 
            // rbG
            // 
            this.rbG.AutoSize = true;
            this.rbG.Checked = true;
            this.rbG.Location = new System.Drawing.Point(21, 29);
            this.rbG.Name = "rbG";
            this.rbG.Size = new System.Drawing.Size(154, 26);
            this.rbG.TabIndex = 0;
            this.rbG.TabStop = true;
            this.rbG.Text = "Somente Guias";
            this.rbG.UseVisualStyleBackColor = true;
            this.rbG.CheckedChanged += new System.EventHandler(this.radioButton1_CheckedChanged);
            // 
            // grpPredef
            // 
            this.grpPredef.Controls.Add(this.btnTornar);
            this.grpPredef.Controls.Add(this.btnCarregar);
            this.grpPredef.Controls.Add(this.btnSalvar);
            this.grpPredef.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grpPredef.Location = new System.Drawing.Point(348, 21);
            this.grpPredef.Name = "grpPredef";
            this.grpPredef.Size = new System.Drawing.Size(563, 73);
            this.grpPredef.TabIndex = 25;
            this.grpPredef.TabStop = false;
            this.grpPredef.Text = "Predefinições";
            // 
            // btnTornar
            // 
            this.btnTornar.Location = new System.Drawing.Point(369, 28);
            this.btnTornar.Name = "btnTornar";
            this.btnTornar.Size = new System.Drawing.Size(184, 33);
            this.btnTornar.TabIndex = 25;
            this.btnTornar.Text = "Tornar Padrão";
            this.btnTornar.UseVisualStyleBackColor = true;
            this.btnTornar.Click += new System.EventHandler(this.btnTornar_Click);
            // 
            // btnCarregar
            // 
            this.btnCarregar.Location = new System.Drawing.Point(12, 28);
            this.btnCarregar.Name = "btnCarregar";
            this.btnCarregar.Size = new System.Drawing.Size(172, 33);
            this.btnCarregar.TabIndex = 25;
            this.btnCarregar.Text = "Carregar...";
            this.btnCarregar.UseVisualStyleBackColor = true;
            this.btnCarregar.Click += new System.EventHandler(this.btnCarregar_Click);
            // 
            // btnSalvar
            // 
            this.btnSalvar.Location = new System.Drawing.Point(190, 28);
            this.btnSalvar.Name = "btnSalvar";
            this.btnSalvar.Size = new System.Drawing.Size(172, 33);
            this.btnSalvar.TabIndex = 0;
            this.btnSalvar.Text = "Salvar...";
            this.btnSalvar.UseVisualStyleBackColor = true;
            this.btnSalvar.Click += new System.EventHandler(this.btnSalvar_Click);
            // 
            // grpHead
            // 
            this.grpHead.Controls.Add(this.pctHead);
            this.grpHead.Controls.Add(this.lblPassadas);
            this.grpHead.Controls.Add(this.nrPassadas);
            this.grpHead.Controls.Add(this.btnDentro);
            this.grpHead.Controls.Add(this.btnFora);
            this.grpHead.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grpHead.Location = new System.Drawing.Point(18, 385);
            this.grpHead.Name = "grpHead";
            this.grpHead.Size = new System.Drawing.Size(468, 132);
            this.grpHead.TabIndex = 28;
            this.grpHead.TabStop = false;
            this.grpHead.Text = "Linhas de Cabeceira";
            // 
            // pctHead
            // 
            this.pctHead.Image = global::AGENGINE_DISTRIBUTION.Properties.Resources.LINHAS21;
            this.pctHead.Location = new System.Drawing.Point(19, 37);
            this.pctHead.Name = "pctHead";
            this.pctHead.Size = new System.Drawing.Size(84, 84);
            this.pctHead.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pctHead.TabIndex = 30;
            this.pctHead.TabStop = false;
            this.pctHead.Click += new System.EventHandler(this.pctHead_Click);
            // 
            // lblPassadas
            // 
            this.lblPassadas.AutoSize = true;
            this.lblPassadas.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblPassadas.Location = new System.Drawing.Point(122, 49);
            this.lblPassadas.Name = "lblPassadas";
            this.lblPassadas.Size = new System.Drawing.Size(89, 22);
            this.lblPassadas.TabIndex = 28;
            this.lblPassadas.Text = "Passadas";
            // 
            // nrPassadas
            // 
            this.nrPassadas.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.nrPassadas.Location = new System.Drawing.Point(126, 79);
            this.nrPassadas.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.nrPassadas.Name = "nrPassadas";
            this.nrPassadas.Size = new System.Drawing.Size(96, 28);
            this.nrPassadas.TabIndex = 29;
            this.nrPassadas.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.nrPassadas.Value = new decimal(new int[] { 2, 0, 0, 0 });
            this.nrPassadas.ValueChanged += new System.EventHandler(this.nrPassadas_ValueChanged);
            // 
            // btnDentro
            // 
            this.btnDentro.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnDentro.Location = new System.Drawing.Point(241, 29);
            this.btnDentro.Name = "btnDentro";
            this.btnDentro.Size = new System.Drawing.Size(203, 42);
            this.btnDentro.TabIndex = 27;
            this.btnDentro.Text = "Criar Para Dentro";
            this.btnDentro.UseVisualStyleBackColor = true;
            this.btnDentro.Click += new System.EventHandler(this.button4_Click);
            // 
            // btnFora
            // 
            this.btnFora.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnFora.Location = new System.Drawing.Point(241, 79);
            this.btnFora.Name = "btnFora";
            this.btnFora.Size = new System.Drawing.Size(203, 42);
            this.btnFora.TabIndex = 26;
            this.btnFora.Text = "Criar Para Fora";
            this.btnFora.UseVisualStyleBackColor = true;
            this.btnFora.Click += new System.EventHandler(this.button3_Click);
            // 
            // grpLinhas
            // 
            this.grpLinhas.Controls.Add(this.pctInternas);
            this.grpLinhas.Controls.Add(this.btnCriar);
            this.grpLinhas.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.grpLinhas.Location = new System.Drawing.Point(500, 385);
            this.grpLinhas.Name = "grpLinhas";
            this.grpLinhas.Size = new System.Drawing.Size(260, 132);
            this.grpLinhas.TabIndex = 29;
            this.grpLinhas.TabStop = false;
            this.grpLinhas.Text = "Linhas Internas";
            // 
            // pctInternas
            // 
            this.pctInternas.Image = global::AGENGINE_DISTRIBUTION.Properties.Resources.LINHAS12;
            this.pctInternas.Location = new System.Drawing.Point(23, 37);
            this.pctInternas.Name = "pctInternas";
            this.pctInternas.Size = new System.Drawing.Size(84, 84);
            this.pctInternas.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pctInternas.TabIndex = 31;
            this.pctInternas.TabStop = false;
            // 
            // btnCriar
            // 
            this.btnCriar.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCriar.Location = new System.Drawing.Point(120, 29);
            this.btnCriar.Name = "btnCriar";
            this.btnCriar.Size = new System.Drawing.Size(120, 92);
            this.btnCriar.TabIndex = 4;
            this.btnCriar.Text = "Criar";
            this.btnCriar.UseVisualStyleBackColor = true;
            this.btnCriar.Click += new System.EventHandler(this.button1_Click);
            // 
            // pctLinhas
            // 
            this.pctLinhas.BackColor = System.Drawing.Color.White;
            this.pctLinhas.Image = ((System.Drawing.Image)(resources.GetObject("pctLinhas.Image")));
            this.pctLinhas.Location = new System.Drawing.Point(18, 21);
            this.pctLinhas.Name = "pctLinhas";
            this.pctLinhas.Size = new System.Drawing.Size(310, 352);
            this.pctLinhas.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pctLinhas.TabIndex = 6;
            this.pctLinhas.TabStop = false;
            this.pctLinhas.Click += new System.EventHandler(this.pictureBox1_Click);
            // 
            // btnSelecionar
            // 
            this.btnSelecionar.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSelecionar.Location = new System.Drawing.Point(782, 414);
            this.btnSelecionar.Name = "btnSelecionar";
            this.btnSelecionar.Size = new System.Drawing.Size(129, 42);
            this.btnSelecionar.TabIndex = 30;
            this.btnSelecionar.Text = "Selecionar";
            this.btnSelecionar.UseVisualStyleBackColor = true;
            this.btnSelecionar.Click += new System.EventHandler(this.btnSelecionar_Click);
            // 
            // nrVertices
            // 
            this.nrVertices.DecimalPlaces = 2;
            this.nrVertices.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.nrVertices.Increment = new decimal(new int[] { 1, 0, 0, 65536 });
            this.nrVertices.Location = new System.Drawing.Point(815, 310);
            this.nrVertices.Name = "nrVertices";
            this.nrVertices.Size = new System.Drawing.Size(96, 28);
            this.nrVertices.TabIndex = 31;
            this.nrVertices.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.nrVertices.Value = new decimal(new int[] { 3, 0, 0, 0 });
            // 
            // chkVertices
            // 
            this.chkVertices.AutoSize = true;
            this.chkVertices.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkVertices.Location = new System.Drawing.Point(348, 311);
            this.chkVertices.Name = "chkVertices";
            this.chkVertices.Size = new System.Drawing.Size(443, 26);
            this.chkVertices.TabIndex = 32;
            this.chkVertices.Text = "Controlar o espaçamento máximo entre vértices (m)";
            this.chkVertices.UseVisualStyleBackColor = true;
            this.chkVertices.CheckedChanged += new System.EventHandler(this.chkVertices_CheckedChanged);
            // 
            // chkRound
            // 
            this.chkRound.AutoSize = true;
            this.chkRound.Font = new System.Drawing.Font("Microsoft Sans Serif", 10.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.chkRound.Location = new System.Drawing.Point(348, 347);
            this.chkRound.Name = "chkRound";
            this.chkRound.Size = new System.Drawing.Size(458, 26);
            this.chkRound.TabIndex = 33;
            this.chkRound.Text = "Arredondar Cantos para Minimizar Ângulos Fechados";
            this.chkRound.UseVisualStyleBackColor = true;
            // 
            // FURROWS
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(929, 531);
            this.ControlBox = false;
            this.Controls.Add(this.chkRound);
            this.Controls.Add(this.chkVertices);
            this.Controls.Add(this.nrVertices);
            this.Controls.Add(this.btnSelecionar);
            this.Controls.Add(this.grpLinhas);
            this.Controls.Add(this.grpHead);
            this.Controls.Add(this.grpPredef);
            this.Controls.Add(this.groupBox3);
            this.Controls.Add(this.grpCroplines);
            this.Controls.Add(this.grpGuidelines);
            this.Controls.Add(this.pctLinhas);
            this.Controls.Add(this.btnSair);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "FURROWS";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Linhas de Sulcação, Plantio e Colheita";
            this.Load += new System.EventHandler(this.FURROWS_Load);
            ((System.ComponentModel.ISupportInitialize)(this.nrEspCurvas)).EndInit();
            this.grpCroplines.ResumeLayout(false);
            this.grpCroplines.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nrEspac)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nrLinhas)).EndInit();
            this.grpGuidelines.ResumeLayout(false);
            this.grpGuidelines.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.grpPredef.ResumeLayout(false);
            this.grpHead.ResumeLayout(false);
            this.grpHead.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pctHead)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nrPassadas)).EndInit();
            this.grpLinhas.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pctInternas)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pctLinhas)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nrVertices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.NumericUpDown nrEspCurvas;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button btnSair;
        private System.Windows.Forms.PictureBox pctLinhas;
        private System.Windows.Forms.GroupBox grpCroplines;
        private System.Windows.Forms.NumericUpDown nrEspac;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.NumericUpDown nrLinhas;
        private System.Windows.Forms.GroupBox grpGuidelines;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.GroupBox grpPredef;
        private System.Windows.Forms.Button btnTornar;
        private System.Windows.Forms.Button btnCarregar;
        private System.Windows.Forms.Button btnSalvar;
        private System.Windows.Forms.RadioButton rbGC;
        private System.Windows.Forms.RadioButton rbC;
        private System.Windows.Forms.RadioButton rbG;
        private System.Windows.Forms.GroupBox grpHead;
        private System.Windows.Forms.PictureBox pctHead;
        private System.Windows.Forms.Label lblPassadas;
        private System.Windows.Forms.NumericUpDown nrPassadas;
        private System.Windows.Forms.GroupBox grpLinhas;
        private System.Windows.Forms.PictureBox pctInternas;
        private System.Windows.Forms.Button btnDentro;
        private System.Windows.Forms.Button btnFora;
        private System.Windows.Forms.Button btnCriar;
        private System.Windows.Forms.Button btnSelecionar;
        private System.Windows.Forms.NumericUpDown nrVertices;
        private System.Windows.Forms.CheckBox chkVertices;
        private System.Windows.Forms.CheckBox chkRound;
    }
}
