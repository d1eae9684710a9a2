/*
 * Designer half of the import form: creates and lays out its controls, wires their events to the
 * handlers in the other part of the class, and configures the BackgroundWorker for cancellation.
 * The controls declared at the end are the fields that the logic reads and updates.
 */
namespace ALNENEX
{
    partial class ALNENEX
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
            // components holds the ToolTip created with it, so disposing it releases the tooltip
            // as well.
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ALNENEX));
            this.cbElevacao = new System.Windows.Forms.CheckBox();
            this.cbAtt = new System.Windows.Forms.CheckBox();
            this.btnLerTXT = new System.Windows.Forms.Button();
            this.dgOpen = new System.Windows.Forms.OpenFileDialog();
            this.listDados = new System.Windows.Forms.ListView();
            this.listLat = new System.Windows.Forms.ComboBox();
            this.lbLat = new System.Windows.Forms.Label();
            this.lbLong = new System.Windows.Forms.Label();
            this.listLong = new System.Windows.Forms.ComboBox();
            this.lbElev = new System.Windows.Forms.Label();
            this.listElev = new System.Windows.Forms.ComboBox();
            this.btnImporta = new System.Windows.Forms.Button();
            this.txtFile = new System.Windows.Forms.TextBox();
            this.btnCancel = new System.Windows.Forms.Button();
            this.gpbFile = new System.Windows.Forms.GroupBox();
            this.gpbTipo = new System.Windows.Forms.GroupBox();
            this.rbLargura = new System.Windows.Forms.RadioButton();
            this.rbDelimitado = new System.Windows.Forms.RadioButton();
            this.rbPontoVirgula = new System.Windows.Forms.RadioButton();
            this.rbVirgula = new System.Windows.Forms.RadioButton();
            this.rbEspaco = new System.Windows.Forms.RadioButton();
            this.rbTabulacao = new System.Windows.Forms.RadioButton();
            this.rbOutros = new System.Windows.Forms.RadioButton();
            this.txtOutros = new System.Windows.Forms.TextBox();
            this.txtLargura = new System.Windows.Forms.TextBox();
            this.gpbOpcoes = new System.Windows.Forms.GroupBox();
            this.btnAtualizar = new System.Windows.Forms.Button();
            this.lbExemplo = new System.Windows.Forms.Label();
            this.cbTitulos = new System.Windows.Forms.CheckBox();
            this.listCoords = new System.Windows.Forms.ComboBox();
            this.lbCoords = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.ttAtualizar = new System.Windows.Forms.ToolTip(this.components);
            this.btnStop = new System.Windows.Forms.Button();
            this.bgw = new System.ComponentModel.BackgroundWorker();
            this.lbVersao = new System.Windows.Forms.Label();
            this.gpbFile.SuspendLayout();
            this.gpbTipo.SuspendLayout();
            this.gpbOpcoes.SuspendLayout();
            this.SuspendLayout();
            // 
            // cbElevacao
            // 
            this.cbElevacao.AutoSize = true;
            this.cbElevacao.Checked = true;
            this.cbElevacao.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cbElevacao.Location = new System.Drawing.Point(12, 630);
            this.cbElevacao.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.cbElevacao.Name = "cbElevacao";
            this.cbElevacao.Size = new System.Drawing.Size(88, 21);
            this.cbElevacao.TabIndex = 1;
            this.cbElevacao.Text = "Elevação";
            this.cbElevacao.UseVisualStyleBackColor = true;
            this.cbElevacao.Visible = false;
            // 
            // cbAtt
            // 
            this.cbAtt.AutoSize = true;
            this.cbAtt.Checked = true;
            this.cbAtt.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cbAtt.Location = new System.Drawing.Point(825, 591);
            this.cbAtt.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.cbAtt.Name = "cbAtt";
            this.cbAtt.Size = new System.Drawing.Size(142, 21);
            this.cbAtt.TabIndex = 2;
            this.cbAtt.Text = "Importar Atributos";
            this.cbAtt.UseVisualStyleBackColor = true;
            // 
            // btnLerTXT
            // 
            this.btnLerTXT.Enabled = false;
            this.btnLerTXT.Location = new System.Drawing.Point(851, 23);
            this.btnLerTXT.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.btnLerTXT.Name = "btnLerTXT";
            this.btnLerTXT.Size = new System.Drawing.Size(93, 25);
            this.btnLerTXT.TabIndex = 6;
            this.btnLerTXT.Text = "Escolher...";
            this.btnLerTXT.UseVisualStyleBackColor = true;
            this.btnLerTXT.Click += new System.EventHandler(this.btnLerTXT_Click);
            // 
            // dgOpen
            // 
            this.dgOpen.DefaultExt = "TXT";
            this.dgOpen.SupportMultiDottedExtensions = true;
            // 
            // listDados
            // 
            this.listDados.HideSelection = false;
            this.listDados.Location = new System.Drawing.Point(12, 210);
            this.listDados.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.listDados.Name = "listDados";
            this.listDados.Size = new System.Drawing.Size(956, 368);
            this.listDados.TabIndex = 7;
            this.listDados.UseCompatibleStateImageBehavior = false;
            this.listDados.View = System.Windows.Forms.View.Details;
            // 
            // listLat
            // 
            this.listLat.DropDownWidth = 200;
            this.listLat.Enabled = false;
            this.listLat.FormattingEnabled = true;
            this.listLat.Location = new System.Drawing.Point(769, 105);
            this.listLat.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.listLat.Name = "listLat";
            this.listLat.Size = new System.Drawing.Size(199, 24);
            this.listLat.TabIndex = 8;
            this.listLat.SelectedIndexChanged += new System.EventHandler(this.cbLat_SelectedIndexChanged);
            // 
            // lbLat
            // 
            this.lbLat.AutoSize = true;
            this.lbLat.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbLat.Location = new System.Drawing.Point(699, 108);
            this.lbLat.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbLat.Name = "lbLat";
            this.lbLat.Size = new System.Drawing.Size(63, 17);
            this.lbLat.TabIndex = 9;
            this.lbLat.Text = "Lat (Y):";
            // 
            // lbLong
            // 
            this.lbLong.AutoSize = true;
            this.lbLong.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lbLong.Location = new System.Drawing.Point(687, 139);
            this.lbLong.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbLong.Name = "lbLong";
            this.lbLong.Size = new System.Drawing.Size(76, 17);
            this.lbLong.TabIndex = 11;
            this.lbLong.Text = "Long (X):";
            // 
            // listLong
            // 
            this.listLong.DropDownWidth = 200;
            this.listLong.Enabled = false;
            this.listLong.FormattingEnabled = true;
            this.listLong.Location = new System.Drawing.Point(769, 135);
            this.listLong.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.listLong.Name = "listLong";
            this.listLong.Size = new System.Drawing.Size(199, 24);
            this.listLong.TabIndex = 10;
            this.listLong.SelectedIndexChanged += new System.EventHandler(this.cbLong_SelectedIndexChanged);
            // 
            // lbElev
            // 
            this.lbElev.AutoSize = true;
            this.lbElev.Location = new System.Drawing.Point(703, 170);
            this.lbElev.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbElev.Name = "lbElev";
            this.lbElev.Size = new System.Drawing.Size(62, 17);
            this.lbElev.TabIndex = 13;
            this.lbElev.Text = "Elev (Z):";
            // 
            // listElev
            // 
            this.listElev.DropDownWidth = 200;
            this.listElev.Enabled = false;
            this.listElev.FormattingEnabled = true;
            this.listElev.Location = new System.Drawing.Point(769, 166);
            this.listElev.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.listElev.Name = "listElev";
            this.listElev.Size = new System.Drawing.Size(199, 24);
            this.listElev.TabIndex = 12;
            this.listElev.SelectedIndexChanged += new System.EventHandler(this.cbElev_SelectedIndexChanged);
            // 
            // btnImporta
            // 
            this.btnImporta.Enabled = false;
            this.btnImporta.Location = new System.Drawing.Point(357, 630);
            this.btnImporta.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.btnImporta.Name = "btnImporta";
            this.btnImporta.Size = new System.Drawing.Size(133, 28);
            this.btnImporta.TabIndex = 14;
            this.btnImporta.Text = "Importar";
            this.btnImporta.UseVisualStyleBackColor = true;
            this.btnImporta.Click += new System.EventHandler(this.btnImporta_Click);
            // 
            // txtFile
            // 
            this.txtFile.Enabled = false;
            this.txtFile.Location = new System.Drawing.Point(20, 38);
            this.txtFile.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.txtFile.Name = "txtFile";
            this.txtFile.Size = new System.Drawing.Size(833, 22);
            this.txtFile.TabIndex = 15;
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(499, 630);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(133, 28);
            this.btnCancel.TabIndex = 16;
            this.btnCancel.Text = "Cancelar";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // gpbFile
            // 
            this.gpbFile.Controls.Add(this.btnLerTXT);
            this.gpbFile.Location = new System.Drawing.Point(12, 15);
            this.gpbFile.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.gpbFile.Name = "gpbFile";
            this.gpbFile.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.gpbFile.Size = new System.Drawing.Size(957, 63);
            this.gpbFile.TabIndex = 17;
            this.gpbFile.TabStop = false;
            this.gpbFile.Text = "Arquivo:";
            // 
            // gpbTipo
            // 
            this.gpbTipo.Controls.Add(this.rbLargura);
            this.gpbTipo.Controls.Add(this.rbDelimitado);
            this.gpbTipo.Location = new System.Drawing.Point(12, 86);
            this.gpbTipo.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.gpbTipo.Name = "gpbTipo";
            this.gpbTipo.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.gpbTipo.Size = new System.Drawing.Size(155, 117);
            this.gpbTipo.TabIndex = 18;
            this.gpbTipo.TabStop = false;
            this.gpbTipo.Text = "Tipo do Arquivo:";
            // 
            // rbLargura
            // 
            this.rbLargura.AutoSize = true;
            this.rbLargura.Location = new System.Drawing.Point(13, 82);
            this.rbLargura.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbLargura.Name = "rbLargura";
            this.rbLargura.Size = new System.Drawing.Size(129, 21);
            this.rbLargura.TabIndex = 1;
            this.rbLargura.Text = "LARGURA FIXA";
            this.rbLargura.UseVisualStyleBackColor = true;
            // 
            // rbDelimitado
            // 
            this.rbDelimitado.AutoSize = true;
            this.rbDelimitado.Checked = true;
            this.rbDelimitado.Location = new System.Drawing.Point(13, 34);
            this.rbDelimitado.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbDelimitado.Name = "rbDelimitado";
            this.rbDelimitado.Size = new System.Drawing.Size(112, 21);
            this.rbDelimitado.TabIndex = 0;
            this.rbDelimitado.TabStop = true;
            this.rbDelimitado.Text = "DELIMITADO";
            this.rbDelimitado.UseVisualStyleBackColor = true;
            this.rbDelimitado.CheckedChanged += new System.EventHandler(this.rbDelimitado_CheckedChanged);
            // 
            // rbPontoVirgula
            // 
            this.rbPontoVirgula.AutoSize = true;
            this.rbPontoVirgula.Location = new System.Drawing.Point(15, 20);
            this.rbPontoVirgula.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbPontoVirgula.Name = "rbPontoVirgula";
            this.rbPontoVirgula.Size = new System.Drawing.Size(126, 21);
            this.rbPontoVirgula.TabIndex = 2;
            this.rbPontoVirgula.Text = "Ponto e Vírgula";
            this.rbPontoVirgula.UseVisualStyleBackColor = true;
            this.rbPontoVirgula.CheckedChanged += new System.EventHandler(this.rbPontoVirgula_CheckedChanged);
            // 
            // rbVirgula
            // 
            this.rbVirgula.AutoSize = true;
            this.rbVirgula.Location = new System.Drawing.Point(15, 48);
            this.rbVirgula.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbVirgula.Name = "rbVirgula";
            this.rbVirgula.Size = new System.Drawing.Size(73, 21);
            this.rbVirgula.TabIndex = 3;
            this.rbVirgula.Text = "Vírgula";
            this.rbVirgula.UseVisualStyleBackColor = true;
            this.rbVirgula.CheckedChanged += new System.EventHandler(this.rbVirgula_CheckedChanged);
            // 
            // rbEspaco
            // 
            this.rbEspaco.AutoSize = true;
            this.rbEspaco.Location = new System.Drawing.Point(232, 48);
            this.rbEspaco.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbEspaco.Name = "rbEspaco";
            this.rbEspaco.Size = new System.Drawing.Size(76, 21);
            this.rbEspaco.TabIndex = 5;
            this.rbEspaco.Text = "Espaço";
            this.rbEspaco.UseVisualStyleBackColor = true;
            this.rbEspaco.CheckedChanged += new System.EventHandler(this.rbEspaco_CheckedChanged);
            // 
            // rbTabulacao
            // 
            this.rbTabulacao.AutoSize = true;
            this.rbTabulacao.Location = new System.Drawing.Point(232, 20);
            this.rbTabulacao.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbTabulacao.Name = "rbTabulacao";
            this.rbTabulacao.Size = new System.Drawing.Size(96, 21);
            this.rbTabulacao.TabIndex = 4;
            this.rbTabulacao.Text = "Tabulação";
            this.rbTabulacao.UseVisualStyleBackColor = true;
            this.rbTabulacao.CheckedChanged += new System.EventHandler(this.rbTabulacao_CheckedChanged);
            // 
            // rbOutros
            // 
            this.rbOutros.AutoSize = true;
            this.rbOutros.Location = new System.Drawing.Point(427, 20);
            this.rbOutros.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.rbOutros.Name = "rbOutros";
            this.rbOutros.Size = new System.Drawing.Size(72, 21);
            this.rbOutros.TabIndex = 6;
            this.rbOutros.Text = "Outros";
            this.rbOutros.UseVisualStyleBackColor = true;
            this.rbOutros.CheckedChanged += new System.EventHandler(this.rbOutros_CheckedChanged);
            // 
            // txtOutros
            // 
            this.txtOutros.Enabled = false;
            this.txtOutros.Location = new System.Drawing.Point(453, 48);
            this.txtOutros.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.txtOutros.Name = "txtOutros";
            this.txtOutros.Size = new System.Drawing.Size(39, 22);
            this.txtOutros.TabIndex = 7;
            this.txtOutros.TextChanged += new System.EventHandler(this.txtOutros_TextChanged);
            // 
            // txtLargura
            // 
            this.txtLargura.Enabled = false;
            this.txtLargura.Location = new System.Drawing.Point(15, 82);
            this.txtLargura.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.txtLargura.Name = "txtLargura";
            this.txtLargura.Size = new System.Drawing.Size(205, 22);
            this.txtLargura.TabIndex = 20;
            this.txtLargura.TextChanged += new System.EventHandler(this.txtLargura_TextChanged);
            // 
            // gpbOpcoes
            // 
            this.gpbOpcoes.Controls.Add(this.btnAtualizar);
            this.gpbOpcoes.Controls.Add(this.txtOutros);
            this.gpbOpcoes.Controls.Add(this.lbExemplo);
            this.gpbOpcoes.Controls.Add(this.rbOutros);
            this.gpbOpcoes.Controls.Add(this.rbVirgula);
            this.gpbOpcoes.Controls.Add(this.rbEspaco);
            this.gpbOpcoes.Controls.Add(this.rbPontoVirgula);
            this.gpbOpcoes.Controls.Add(this.rbTabulacao);
            this.gpbOpcoes.Controls.Add(this.txtLargura);
            this.gpbOpcoes.Location = new System.Drawing.Point(173, 86);
            this.gpbOpcoes.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.gpbOpcoes.Name = "gpbOpcoes";
            this.gpbOpcoes.Padding = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.gpbOpcoes.Size = new System.Drawing.Size(507, 117);
            this.gpbOpcoes.TabIndex = 21;
            this.gpbOpcoes.TabStop = false;
            this.gpbOpcoes.Text = "Delimitador:";
            // 
            // btnAtualizar
            // 
            this.btnAtualizar.Location = new System.Drawing.Point(408, 80);
            this.btnAtualizar.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.btnAtualizar.Name = "btnAtualizar";
            this.btnAtualizar.Size = new System.Drawing.Size(89, 28);
            this.btnAtualizar.TabIndex = 21;
            this.btnAtualizar.Text = "Atualizar";
            this.btnAtualizar.UseVisualStyleBackColor = true;
            this.btnAtualizar.Click += new System.EventHandler(this.btnAtualizar_Click);
            // 
            // lbExemplo
            // 
            this.lbExemplo.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.lbExemplo.AutoSize = true;
            this.lbExemplo.Location = new System.Drawing.Point(232, 86);
            this.lbExemplo.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbExemplo.Name = "lbExemplo";
            this.lbExemplo.Size = new System.Drawing.Size(161, 17);
            this.lbExemplo.TabIndex = 0;
            this.lbExemplo.Text = "Exemplo: 10,8,5,10,10,7";
            // 
            // cbTitulos
            // 
            this.cbTitulos.AutoSize = true;
            this.cbTitulos.Checked = true;
            this.cbTitulos.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cbTitulos.Location = new System.Drawing.Point(179, 630);
            this.cbTitulos.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.cbTitulos.Name = "cbTitulos";
            this.cbTitulos.Size = new System.Drawing.Size(311, 21);
            this.cbTitulos.TabIndex = 22;
            this.cbTitulos.Text = "Primeira linha contém os nomes dos campos";
            this.cbTitulos.UseVisualStyleBackColor = true;
            this.cbTitulos.Visible = false;
            // 
            // listCoords
            // 
            this.listCoords.FormattingEnabled = true;
            this.listCoords.Location = new System.Drawing.Point(509, 587);
            this.listCoords.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.listCoords.Name = "listCoords";
            this.listCoords.Size = new System.Drawing.Size(307, 24);
            this.listCoords.TabIndex = 23;
            this.listCoords.SelectedIndexChanged += new System.EventHandler(this.listCoords_SelectedIndexChanged);
            // 
            // lbCoords
            // 
            this.lbCoords.AutoSize = true;
            this.lbCoords.Location = new System.Drawing.Point(363, 592);
            this.lbCoords.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lbCoords.Name = "lbCoords";
            this.lbCoords.Size = new System.Drawing.Size(128, 17);
            this.lbCoords.TabIndex = 24;
            this.lbCoords.Text = "Sist. Coordenadas:";
            // 
            // progressBar
            // 
            this.progressBar.ForeColor = System.Drawing.Color.LimeGreen;
            this.progressBar.Location = new System.Drawing.Point(12, 585);
            this.progressBar.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(231, 28);
            this.progressBar.TabIndex = 25;
            // 
            // btnStop
            // 
            this.btnStop.Enabled = false;
            this.btnStop.Location = new System.Drawing.Point(251, 585);
            this.btnStop.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(104, 28);
            this.btnStop.TabIndex = 26;
            this.btnStop.Text = "Interromper";
            this.btnStop.UseVisualStyleBackColor = true;
            this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
            // 
            // bgw
            // 
            this.bgw.WorkerReportsProgress = true;
            this.bgw.WorkerSupportsCancellation = true;
            this.bgw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgw_DoWork);
            this.bgw.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.bgw_ProgressChanged);
            this.bgw.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgw_RunWorkerCompleted);
            // 
            // lbVersao
            // 
            this.lbVersao.AutoSize = true;
            this.lbVersao.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.5F);
            this.lbVersao.Location = new System.Drawing.Point(845, 644);
            this.lbVersao.Name = "lbVersao";
            this.lbVersao.Size = new System.Drawing.Size(43, 13);
            this.lbVersao.TabIndex = 27;
            this.lbVersao.Text = "Versão:";
            // 
            // ALNENEX
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(982, 668);
            this.Controls.Add(this.lbVersao);
            this.Controls.Add(this.btnStop);
            this.Controls.Add(this.progressBar);
            this.Controls.Add(this.lbCoords);
            this.Controls.Add(this.listCoords);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.txtFile);
            this.Controls.Add(this.btnImporta);
            this.Controls.Add(this.lbElev);
            this.Controls.Add(this.listElev);
            this.Controls.Add(this.lbLong);
            this.Controls.Add(this.listLong);
            this.Controls.Add(this.lbLat);
            this.Controls.Add(this.listLat);
            this.Controls.Add(this.listDados);
            this.Controls.Add(this.cbAtt);
            this.Controls.Add(this.cbElevacao);
            this.Controls.Add(this.gpbFile);
            this.Controls.Add(this.gpbTipo);
            this.Controls.Add(this.gpbOpcoes);
            this.Controls.Add(this.cbTitulos);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4, 4, 4, 4);
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(1000, 715);
            this.Name = "ALNENEX";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Importar CSV";
            this.gpbFile.ResumeLayout(false);
            this.gpbTipo.ResumeLayout(false);
            this.gpbTipo.PerformLayout();
            this.gpbOpcoes.ResumeLayout(false);
            this.gpbOpcoes.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        /// <summary>
        /// Created hidden and never read by the form's logic.
        /// </summary>
        private System.Windows.Forms.CheckBox cbElevacao;
        private System.Windows.Forms.CheckBox cbAtt;
        private System.Windows.Forms.Button btnLerTXT;
        /// <summary>
        /// Its FileName becomes the file path used by btnLerTXT_Click.
        /// </summary>
        private System.Windows.Forms.OpenFileDialog dgOpen;
        /// <summary>
        /// Detail-view preview: one column per header cell and one row per non-blank data line.
        /// </summary>
        private System.Windows.Forms.ListView listDados;
        /// <summary>
        /// The latitude, longitude and elevation selectors list the header cells in column order,
        /// so a selected index is also a column index.
        /// </summary>
        private System.Windows.Forms.ComboBox listLat;
        private System.Windows.Forms.Label lbLat;
        private System.Windows.Forms.Label lbLong;
        private System.Windows.Forms.ComboBox listLong;
        private System.Windows.Forms.Label lbElev;
        private System.Windows.Forms.ComboBox listElev;
        private System.Windows.Forms.Button btnImporta;
        private System.Windows.Forms.TextBox txtFile;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.GroupBox gpbFile;
        private System.Windows.Forms.GroupBox gpbTipo;
        private System.Windows.Forms.RadioButton rbLargura;
        private System.Windows.Forms.RadioButton rbDelimitado;
        private System.Windows.Forms.RadioButton rbVirgula;
        private System.Windows.Forms.RadioButton rbPontoVirgula;
        private System.Windows.Forms.TextBox txtOutros;
        private System.Windows.Forms.RadioButton rbOutros;
        private System.Windows.Forms.RadioButton rbEspaco;
        private System.Windows.Forms.RadioButton rbTabulacao;
        private System.Windows.Forms.TextBox txtLargura;
        private System.Windows.Forms.GroupBox gpbOpcoes;
        private System.Windows.Forms.Label lbExemplo;
        /// <summary>
        /// Created hidden; the first non-blank line is always treated as the header.
        /// </summary>
        private System.Windows.Forms.CheckBox cbTitulos;
        private System.Windows.Forms.Button btnAtualizar;
        /// <summary>
        /// Items are filled from the coordinate-system configuration file, parallel to
        /// LCoordsCoodigos.
        /// </summary>
        private System.Windows.Forms.ComboBox listCoords;
        private System.Windows.Forms.Label lbCoords;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.ToolTip ttAtualizar;
        private System.Windows.Forms.Button btnStop;
        /// <summary>
        /// Set to support cancellation and to report progress; its ProgressChanged handler does
        /// nothing, and progress is shown through Invoke instead.
        /// </summary>
        private System.ComponentModel.BackgroundWorker bgw;
        private System.Windows.Forms.Label lbVersao;
    }
}
