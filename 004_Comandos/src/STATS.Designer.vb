<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class STATS
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAçÃO: o procedimento abaixo é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgStats = New System.Windows.Forms.DataGridView()
        Me.chkDtk = New System.Windows.Forms.CheckBox()
        Me.chkZoom = New System.Windows.Forms.CheckBox()
        Me.chkAmp = New System.Windows.Forms.CheckBox()
        Me.txtAmp = New System.Windows.Forms.TextBox()
        Me.txtVar = New System.Windows.Forms.TextBox()
        Me.chkVar = New System.Windows.Forms.CheckBox()
        Me.txtDes = New System.Windows.Forms.TextBox()
        Me.chkDes = New System.Windows.Forms.CheckBox()
        Me.grFilters = New System.Windows.Forms.GroupBox()
        Me.chkLis = New System.Windows.Forms.CheckBox()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        CType(Me.dgStats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grFilters.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgStats
        '
        Me.dgStats.AllowUserToAddRows = False
        Me.dgStats.AllowUserToDeleteRows = False
        Me.dgStats.AllowUserToResizeRows = False
        Me.dgStats.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgStats.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgStats.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgStats.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgStats.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgStats.Location = New System.Drawing.Point(12, 87)
        Me.dgStats.MultiSelect = False
        Me.dgStats.Name = "dgStats"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgStats.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgStats.RowHeadersVisible = False
        Me.dgStats.RowTemplate.Height = 24
        Me.dgStats.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgStats.ShowEditingIcon = False
        Me.dgStats.Size = New System.Drawing.Size(985, 294)
        Me.dgStats.TabIndex = 0
        '
        'chkDtk
        '
        Me.chkDtk.AutoSize = True
        Me.chkDtk.Checked = True
        Me.chkDtk.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDtk.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDtk.Location = New System.Drawing.Point(12, 396)
        Me.chkDtk.Name = "chkDtk"
        Me.chkDtk.Size = New System.Drawing.Size(260, 24)
        Me.chkDtk.TabIndex = 1
        Me.chkDtk.Text = "Destacar Seleção no Desenho"
        Me.chkDtk.UseVisualStyleBackColor = True
        '
        'chkZoom
        '
        Me.chkZoom.AutoSize = True
        Me.chkZoom.Checked = True
        Me.chkZoom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkZoom.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkZoom.Location = New System.Drawing.Point(330, 396)
        Me.chkZoom.Name = "chkZoom"
        Me.chkZoom.Size = New System.Drawing.Size(217, 24)
        Me.chkZoom.TabIndex = 2
        Me.chkZoom.Text = "Aplicar Zoom na Seleção"
        Me.chkZoom.UseVisualStyleBackColor = True
        '
        'chkAmp
        '
        Me.chkAmp.AutoSize = True
        Me.chkAmp.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.chkAmp.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAmp.ForeColor = System.Drawing.Color.White
        Me.chkAmp.Location = New System.Drawing.Point(14, 27)
        Me.chkAmp.Name = "chkAmp"
        Me.chkAmp.Size = New System.Drawing.Size(105, 24)
        Me.chkAmp.TabIndex = 3
        Me.chkAmp.Text = "Amplitude"
        Me.chkAmp.UseVisualStyleBackColor = False
        '
        'txtAmp
        '
        Me.txtAmp.Enabled = False
        Me.txtAmp.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAmp.Location = New System.Drawing.Point(125, 23)
        Me.txtAmp.Name = "txtAmp"
        Me.txtAmp.Size = New System.Drawing.Size(64, 30)
        Me.txtAmp.TabIndex = 4
        Me.txtAmp.Text = "1.0"
        '
        'txtVar
        '
        Me.txtVar.Enabled = False
        Me.txtVar.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVar.Location = New System.Drawing.Point(317, 23)
        Me.txtVar.Name = "txtVar"
        Me.txtVar.Size = New System.Drawing.Size(64, 30)
        Me.txtVar.TabIndex = 6
        Me.txtVar.Text = "0.05"
        '
        'chkVar
        '
        Me.chkVar.AutoSize = True
        Me.chkVar.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.chkVar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkVar.ForeColor = System.Drawing.Color.White
        Me.chkVar.Location = New System.Drawing.Point(210, 27)
        Me.chkVar.Name = "chkVar"
        Me.chkVar.Size = New System.Drawing.Size(101, 24)
        Me.chkVar.TabIndex = 5
        Me.chkVar.Text = "Variância"
        Me.chkVar.UseVisualStyleBackColor = False
        '
        'txtDes
        '
        Me.txtDes.Enabled = False
        Me.txtDes.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDes.Location = New System.Drawing.Point(553, 23)
        Me.txtDes.Name = "txtDes"
        Me.txtDes.Size = New System.Drawing.Size(64, 30)
        Me.txtDes.TabIndex = 8
        Me.txtDes.Text = "0.10"
        '
        'chkDes
        '
        Me.chkDes.AutoSize = True
        Me.chkDes.BackColor = System.Drawing.Color.Green
        Me.chkDes.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDes.ForeColor = System.Drawing.Color.White
        Me.chkDes.Location = New System.Drawing.Point(406, 27)
        Me.chkDes.Name = "chkDes"
        Me.chkDes.Size = New System.Drawing.Size(141, 24)
        Me.chkDes.TabIndex = 7
        Me.chkDes.Text = "Desvio Padrão"
        Me.chkDes.UseVisualStyleBackColor = False
        '
        'grFilters
        '
        Me.grFilters.Controls.Add(Me.txtDes)
        Me.grFilters.Controls.Add(Me.chkAmp)
        Me.grFilters.Controls.Add(Me.chkDes)
        Me.grFilters.Controls.Add(Me.txtAmp)
        Me.grFilters.Controls.Add(Me.txtVar)
        Me.grFilters.Controls.Add(Me.chkVar)
        Me.grFilters.Location = New System.Drawing.Point(12, 12)
        Me.grFilters.Name = "grFilters"
        Me.grFilters.Size = New System.Drawing.Size(632, 69)
        Me.grFilters.TabIndex = 9
        Me.grFilters.TabStop = False
        Me.grFilters.Text = "Identificar Valores Acima de"
        '
        'chkLis
        '
        Me.chkLis.AutoSize = True
        Me.chkLis.Enabled = False
        Me.chkLis.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLis.Location = New System.Drawing.Point(658, 39)
        Me.chkLis.Name = "chkLis"
        Me.chkLis.Size = New System.Drawing.Size(232, 24)
        Me.chkLis.TabIndex = 10
        Me.chkLis.Text = "Filtrar Curvas Identificadas"
        Me.chkLis.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkLis.UseVisualStyleBackColor = True
        '
        'btnSair
        '
        Me.btnSair.Location = New System.Drawing.Point(898, 390)
        Me.btnSair.Name = "btnSair"
        Me.btnSair.Size = New System.Drawing.Size(99, 34)
        Me.btnSair.TabIndex = 11
        Me.btnSair.Text = "SAIR"
        Me.btnSair.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(670, 390)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(191, 34)
        Me.Button1.TabIndex = 12
        Me.Button1.Text = "SAIR E DESTACAR"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'STATS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1009, 436)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.chkLis)
        Me.Controls.Add(Me.grFilters)
        Me.Controls.Add(Me.chkZoom)
        Me.Controls.Add(Me.chkDtk)
        Me.Controls.Add(Me.dgStats)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "STATS"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Análise de Tendência Central e Dispersão de Cotas"
        Me.TopMost = True
        CType(Me.dgStats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grFilters.ResumeLayout(False)
        Me.grFilters.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgStats As DataGridView
    Friend WithEvents chkDtk As CheckBox
    Friend WithEvents chkZoom As CheckBox
    Friend WithEvents chkAmp As CheckBox
    Friend WithEvents txtAmp As TextBox
    Friend WithEvents txtVar As TextBox
    Friend WithEvents chkVar As CheckBox
    Friend WithEvents txtDes As TextBox
    Friend WithEvents chkDes As CheckBox
    Friend WithEvents grFilters As GroupBox
    Friend WithEvents chkLis As CheckBox
    Friend WithEvents btnSair As Button
    Friend WithEvents Button1 As Button
End Class
