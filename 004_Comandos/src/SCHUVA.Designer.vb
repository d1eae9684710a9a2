<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SCHUVA
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SCHUVA))
        Me.bIntensidade = New System.Windows.Forms.TrackBar()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.nGrid = New System.Windows.Forms.NumericUpDown()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnEspTela = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkTema = New System.Windows.Forms.CheckBox()
        Me.chkAlaga = New System.Windows.Forms.CheckBox()
        Me.chkSaida = New System.Windows.Forms.CheckBox()
        Me.chkSimp = New System.Windows.Forms.CheckBox()
        Me.dvSimp = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.pctSimp = New System.Windows.Forms.NumericUpDown()
        Me.btnEnxurrada = New System.Windows.Forms.Button()
        Me.grpbxEnxurrada = New System.Windows.Forms.GroupBox()
        Me.chkLegFlood = New System.Windows.Forms.CheckBox()
        Me.btnLimpar = New System.Windows.Forms.Button()
        Me.chkElevacoes = New System.Windows.Forms.CheckBox()
        Me.chkSetaEscoa = New System.Windows.Forms.CheckBox()
        Me.grpbxAlagamento = New System.Windows.Forms.GroupBox()
        Me.lblRaioAlaga = New System.Windows.Forms.Label()
        Me.RaioAlaga = New System.Windows.Forms.NumericUpDown()
        Me.cbIntensidade = New System.Windows.Forms.ComboBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.imgTick = New System.Windows.Forms.PictureBox()
        CType(Me.bIntensidade, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.dvSimp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.pctSimp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpbxEnxurrada.SuspendLayout()
        Me.grpbxAlagamento.SuspendLayout()
        CType(Me.RaioAlaga, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgTick, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'bIntensidade
        '
        Me.bIntensidade.Location = New System.Drawing.Point(20, 3)
        Me.bIntensidade.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.bIntensidade.Maximum = 100
        Me.bIntensidade.Minimum = 1
        Me.bIntensidade.Name = "bIntensidade"
        Me.bIntensidade.Size = New System.Drawing.Size(659, 56)
        Me.bIntensidade.TabIndex = 0
        Me.bIntensidade.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.bIntensidade.Value = 15
        '
        'btnOk
        '
        Me.btnOk.AutoSize = True
        Me.btnOk.Location = New System.Drawing.Point(875, 192)
        Me.btnOk.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(103, 32)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "Ok"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.AutoSize = True
        Me.btnCancel.Location = New System.Drawing.Point(985, 192)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(103, 32)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'nGrid
        '
        Me.nGrid.AutoSize = True
        Me.nGrid.Enabled = False
        Me.nGrid.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nGrid.Location = New System.Drawing.Point(12, 28)
        Me.nGrid.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.nGrid.Name = "nGrid"
        Me.nGrid.Size = New System.Drawing.Size(101, 28)
        Me.nGrid.TabIndex = 4
        Me.nGrid.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(875, 10)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(213, 167)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 9
        Me.PictureBox1.TabStop = False
        '
        'btnEspTela
        '
        Me.btnEspTela.AutoSize = True
        Me.btnEspTela.Location = New System.Drawing.Point(119, 27)
        Me.btnEspTela.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnEspTela.Name = "btnEspTela"
        Me.btnEspTela.Size = New System.Drawing.Size(206, 32)
        Me.btnEspTela.TabIndex = 10
        Me.btnEspTela.Text = "Especificar manualmente..."
        Me.btnEspTela.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.AutoSize = True
        Me.GroupBox1.Controls.Add(Me.nGrid)
        Me.GroupBox1.Controls.Add(Me.btnEspTela)
        Me.GroupBox1.Location = New System.Drawing.Point(527, 165)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(0)
        Me.GroupBox1.Size = New System.Drawing.Size(334, 76)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Medida da Grade Amostral"
        '
        'chkTema
        '
        Me.chkTema.AutoSize = True
        Me.chkTema.Location = New System.Drawing.Point(20, 78)
        Me.chkTema.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkTema.Name = "chkTema"
        Me.chkTema.Size = New System.Drawing.Size(219, 21)
        Me.chkTema.TabIndex = 12
        Me.chkTema.Text = "Visualizar com transparências"
        Me.chkTema.UseVisualStyleBackColor = True
        '
        'chkAlaga
        '
        Me.chkAlaga.AutoSize = True
        Me.chkAlaga.Location = New System.Drawing.Point(12, 29)
        Me.chkAlaga.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkAlaga.Name = "chkAlaga"
        Me.chkAlaga.Size = New System.Drawing.Size(185, 21)
        Me.chkAlaga.TabIndex = 13
        Me.chkAlaga.Text = "Destacar Pontos Críticos"
        Me.chkAlaga.UseVisualStyleBackColor = True
        '
        'chkSaida
        '
        Me.chkSaida.AutoSize = True
        Me.chkSaida.Location = New System.Drawing.Point(20, 53)
        Me.chkSaida.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkSaida.Name = "chkSaida"
        Me.chkSaida.Size = New System.Drawing.Size(192, 21)
        Me.chkSaida.TabIndex = 14
        Me.chkSaida.Text = "Destacar pontos de saída"
        Me.chkSaida.UseVisualStyleBackColor = True
        '
        'chkSimp
        '
        Me.chkSimp.AutoSize = True
        Me.chkSimp.Location = New System.Drawing.Point(273, 91)
        Me.chkSimp.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkSimp.Name = "chkSimp"
        Me.chkSimp.Size = New System.Drawing.Size(156, 21)
        Me.chkSimp.TabIndex = 16
        Me.chkSimp.Text = "Simplificar o terreno"
        Me.chkSimp.UseVisualStyleBackColor = True
        '
        'dvSimp
        '
        Me.dvSimp.AutoSize = True
        Me.dvSimp.DecimalPlaces = 2
        Me.dvSimp.Enabled = False
        Me.dvSimp.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dvSimp.Increment = New Decimal(New Integer() {5, 0, 0, 131072})
        Me.dvSimp.Location = New System.Drawing.Point(26, 23)
        Me.dvSimp.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.dvSimp.Maximum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.dvSimp.Minimum = New Decimal(New Integer() {5, 0, 0, 131072})
        Me.dvSimp.Name = "dvSimp"
        Me.dvSimp.Size = New System.Drawing.Size(99, 28)
        Me.dvSimp.TabIndex = 17
        Me.dvSimp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.dvSimp.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GroupBox2
        '
        Me.GroupBox2.AutoSize = True
        Me.GroupBox2.Controls.Add(Me.dvSimp)
        Me.GroupBox2.Location = New System.Drawing.Point(697, 66)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(0)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(0)
        Me.GroupBox2.Size = New System.Drawing.Size(169, 68)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Desvio Máximo em Z"
        '
        'GroupBox3
        '
        Me.GroupBox3.AutoSize = True
        Me.GroupBox3.Controls.Add(Me.pctSimp)
        Me.GroupBox3.Location = New System.Drawing.Point(527, 66)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(0)
        Me.GroupBox3.Size = New System.Drawing.Size(154, 68)
        Me.GroupBox3.TabIndex = 19
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "% de Simplificação"
        '
        'pctSimp
        '
        Me.pctSimp.AutoSize = True
        Me.pctSimp.Enabled = False
        Me.pctSimp.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pctSimp.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.pctSimp.Location = New System.Drawing.Point(26, 23)
        Me.pctSimp.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.pctSimp.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.pctSimp.Name = "pctSimp"
        Me.pctSimp.Size = New System.Drawing.Size(99, 28)
        Me.pctSimp.TabIndex = 17
        Me.pctSimp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.pctSimp.Value = New Decimal(New Integer() {75, 0, 0, 0})
        '
        'btnEnxurrada
        '
        Me.btnEnxurrada.AutoSize = True
        Me.btnEnxurrada.Location = New System.Drawing.Point(14, 30)
        Me.btnEnxurrada.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnEnxurrada.Name = "btnEnxurrada"
        Me.btnEnxurrada.Size = New System.Drawing.Size(98, 32)
        Me.btnEnxurrada.TabIndex = 20
        Me.btnEnxurrada.Text = "Classificar"
        Me.btnEnxurrada.UseVisualStyleBackColor = True
        '
        'grpbxEnxurrada
        '
        Me.grpbxEnxurrada.Controls.Add(Me.chkLegFlood)
        Me.grpbxEnxurrada.Controls.Add(Me.btnLimpar)
        Me.grpbxEnxurrada.Controls.Add(Me.btnEnxurrada)
        Me.grpbxEnxurrada.Location = New System.Drawing.Point(282, 139)
        Me.grpbxEnxurrada.Name = "grpbxEnxurrada"
        Me.grpbxEnxurrada.Size = New System.Drawing.Size(229, 102)
        Me.grpbxEnxurrada.TabIndex = 21
        Me.grpbxEnxurrada.TabStop = False
        Me.grpbxEnxurrada.Text = "Fluxos de Enxurrada"
        '
        'chkLegFlood
        '
        Me.chkLegFlood.AutoSize = True
        Me.chkLegFlood.Location = New System.Drawing.Point(14, 70)
        Me.chkLegFlood.Name = "chkLegFlood"
        Me.chkLegFlood.Size = New System.Drawing.Size(129, 21)
        Me.chkLegFlood.TabIndex = 22
        Me.chkLegFlood.Text = "Inserir Legenda"
        Me.chkLegFlood.UseVisualStyleBackColor = True
        '
        'btnLimpar
        '
        Me.btnLimpar.AutoSize = True
        Me.btnLimpar.Location = New System.Drawing.Point(118, 30)
        Me.btnLimpar.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnLimpar.Name = "btnLimpar"
        Me.btnLimpar.Size = New System.Drawing.Size(98, 32)
        Me.btnLimpar.TabIndex = 21
        Me.btnLimpar.Text = "Limpar"
        Me.btnLimpar.UseVisualStyleBackColor = True
        '
        'chkElevacoes
        '
        Me.chkElevacoes.AutoSize = True
        Me.chkElevacoes.Location = New System.Drawing.Point(20, 103)
        Me.chkElevacoes.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkElevacoes.Name = "chkElevacoes"
        Me.chkElevacoes.Size = New System.Drawing.Size(159, 21)
        Me.chkElevacoes.TabIndex = 22
        Me.chkElevacoes.Text = "Visualizar elevações"
        Me.chkElevacoes.UseVisualStyleBackColor = True
        '
        'chkSetaEscoa
        '
        Me.chkSetaEscoa.AutoSize = True
        Me.chkSetaEscoa.Location = New System.Drawing.Point(273, 66)
        Me.chkSetaEscoa.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkSetaEscoa.Name = "chkSetaEscoa"
        Me.chkSetaEscoa.Size = New System.Drawing.Size(230, 21)
        Me.chkSetaEscoa.TabIndex = 23
        Me.chkSetaEscoa.Text = "Visualizar setas de escoamento"
        Me.chkSetaEscoa.UseVisualStyleBackColor = True
        '
        'grpbxAlagamento
        '
        Me.grpbxAlagamento.Controls.Add(Me.lblRaioAlaga)
        Me.grpbxAlagamento.Controls.Add(Me.RaioAlaga)
        Me.grpbxAlagamento.Controls.Add(Me.chkAlaga)
        Me.grpbxAlagamento.Location = New System.Drawing.Point(20, 139)
        Me.grpbxAlagamento.Name = "grpbxAlagamento"
        Me.grpbxAlagamento.Size = New System.Drawing.Size(245, 102)
        Me.grpbxAlagamento.TabIndex = 24
        Me.grpbxAlagamento.TabStop = False
        Me.grpbxAlagamento.Text = "Alagamento"
        '
        'lblRaioAlaga
        '
        Me.lblRaioAlaga.AutoSize = True
        Me.lblRaioAlaga.Location = New System.Drawing.Point(9, 65)
        Me.lblRaioAlaga.Name = "lblRaioAlaga"
        Me.lblRaioAlaga.Size = New System.Drawing.Size(98, 17)
        Me.lblRaioAlaga.TabIndex = 26
        Me.lblRaioAlaga.Text = "Raio do Ponto"
        '
        'RaioAlaga
        '
        Me.RaioAlaga.AutoSize = True
        Me.RaioAlaga.Enabled = False
        Me.RaioAlaga.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RaioAlaga.Location = New System.Drawing.Point(152, 61)
        Me.RaioAlaga.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.RaioAlaga.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.RaioAlaga.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.RaioAlaga.Name = "RaioAlaga"
        Me.RaioAlaga.Size = New System.Drawing.Size(80, 28)
        Me.RaioAlaga.TabIndex = 25
        Me.RaioAlaga.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.RaioAlaga.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cbIntensidade
        '
        Me.cbIntensidade.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbIntensidade.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbIntensidade.FormattingEnabled = True
        Me.cbIntensidade.Location = New System.Drawing.Point(685, 12)
        Me.cbIntensidade.Name = "cbIntensidade"
        Me.cbIntensidade.Size = New System.Drawing.Size(137, 30)
        Me.cbIntensidade.TabIndex = 25
        '
        'btnSave
        '
        Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"), System.Drawing.Image)
        Me.btnSave.Location = New System.Drawing.Point(828, 10)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(38, 35)
        Me.btnSave.TabIndex = 27
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'imgTick
        '
        Me.imgTick.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.imgTick.Image = CType(resources.GetObject("imgTick.Image"), System.Drawing.Image)
        Me.imgTick.Location = New System.Drawing.Point(836, 18)
        Me.imgTick.Name = "imgTick"
        Me.imgTick.Size = New System.Drawing.Size(24, 20)
        Me.imgTick.TabIndex = 28
        Me.imgTick.TabStop = False
        '
        'SCHUVA
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(1131, 277)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.cbIntensidade)
        Me.Controls.Add(Me.grpbxAlagamento)
        Me.Controls.Add(Me.chkSetaEscoa)
        Me.Controls.Add(Me.chkElevacoes)
        Me.Controls.Add(Me.grpbxEnxurrada)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.chkSimp)
        Me.Controls.Add(Me.chkSaida)
        Me.Controls.Add(Me.chkTema)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.bIntensidade)
        Me.Controls.Add(Me.imgTick)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "SCHUVA"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Densidade da Grade Amostral"
        CType(Me.bIntensidade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.dvSimp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.pctSimp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpbxEnxurrada.ResumeLayout(False)
        Me.grpbxEnxurrada.PerformLayout()
        Me.grpbxAlagamento.ResumeLayout(False)
        Me.grpbxAlagamento.PerformLayout()
        CType(Me.RaioAlaga, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgTick, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents bIntensidade As TrackBar
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents nGrid As NumericUpDown
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents btnEspTela As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkTema As CheckBox
    Friend WithEvents chkAlaga As CheckBox
    Friend WithEvents chkSaida As CheckBox
    Friend WithEvents chkSimp As CheckBox
    Friend WithEvents dvSimp As NumericUpDown
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents pctSimp As NumericUpDown
    Friend WithEvents btnEnxurrada As Button
    Friend WithEvents grpbxEnxurrada As GroupBox
    Friend WithEvents btnLimpar As Button
    Friend WithEvents chkElevacoes As CheckBox
    Friend WithEvents chkSetaEscoa As CheckBox
    Friend WithEvents grpbxAlagamento As GroupBox
    Friend WithEvents lblRaioAlaga As Label
    Friend WithEvents RaioAlaga As NumericUpDown
    Friend WithEvents chkLegFlood As CheckBox
    Friend WithEvents cbIntensidade As ComboBox
    Friend WithEvents btnSave As Button
    Friend WithEvents imgTick As PictureBox
End Class
