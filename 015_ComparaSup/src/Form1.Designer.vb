<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Map1 = New DotSpatial.Controls.Map()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.cmp_plan = New System.Windows.Forms.ListBox()
        Me.cmp_exe = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.shp_executado = New System.Windows.Forms.Label()
        Me.shp_planejado = New System.Windows.Forms.Label()
        Me.Refinamento = New System.Windows.Forms.TrackBar()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.val_ref = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.Refinamento, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(1046, 227)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(92, 52)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(1046, 174)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(92, 47)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Button2"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(1045, 253)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(93, 46)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "Button3"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Map1
        '
        Me.Map1.AllowDrop = True
        Me.Map1.BackColor = System.Drawing.Color.White
        Me.Map1.CollectAfterDraw = False
        Me.Map1.CollisionDetection = False
        Me.Map1.ExtendBuffer = False
        Me.Map1.FunctionMode = DotSpatial.Controls.FunctionMode.None
        Me.Map1.IsBusy = False
        Me.Map1.IsZoomedToMaxExtent = False
        Me.Map1.Legend = Nothing
        Me.Map1.Location = New System.Drawing.Point(1033, 309)
        Me.Map1.Name = "Map1"
        Me.Map1.ProgressHandler = Nothing
        Me.Map1.ProjectionModeDefine = DotSpatial.Controls.ActionMode.[Default]
        Me.Map1.ProjectionModeReproject = DotSpatial.Controls.ActionMode.[Default]
        Me.Map1.RedrawLayersWhileResizing = False
        Me.Map1.SelectionEnabled = True
        Me.Map1.Size = New System.Drawing.Size(2500, 2500)
        Me.Map1.TabIndex = 3
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(139, 344)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(101, 29)
        Me.Button4.TabIndex = 4
        Me.Button4.Text = "Analisar"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(1046, 202)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(92, 49)
        Me.Button5.TabIndex = 5
        Me.Button5.Text = "Button5"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 309)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(344, 22)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 6
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(255, 344)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(101, 29)
        Me.Button6.TabIndex = 7
        Me.Button6.Text = "Sair"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'cmp_plan
        '
        Me.cmp_plan.FormattingEnabled = True
        Me.cmp_plan.Location = New System.Drawing.Point(13, 111)
        Me.cmp_plan.Name = "cmp_plan"
        Me.cmp_plan.Size = New System.Drawing.Size(164, 134)
        Me.cmp_plan.TabIndex = 8
        '
        'cmp_exe
        '
        Me.cmp_exe.FormattingEnabled = True
        Me.cmp_exe.Location = New System.Drawing.Point(192, 111)
        Me.cmp_exe.Name = "cmp_exe"
        Me.cmp_exe.Size = New System.Drawing.Size(164, 134)
        Me.cmp_exe.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 90)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Campo Planejado"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(189, 90)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(94, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Campo Executado"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.shp_executado)
        Me.GroupBox1.Controls.Add(Me.shp_planejado)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(343, 67)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Origem dos Dados"
        '
        'shp_executado
        '
        Me.shp_executado.AutoSize = True
        Me.shp_executado.Location = New System.Drawing.Point(14, 44)
        Me.shp_executado.Name = "shp_executado"
        Me.shp_executado.Size = New System.Drawing.Size(76, 13)
        Me.shp_executado.TabIndex = 16
        Me.shp_executado.Text = "EXECUTADO:"
        '
        'shp_planejado
        '
        Me.shp_planejado.AutoSize = True
        Me.shp_planejado.Location = New System.Drawing.Point(14, 23)
        Me.shp_planejado.Name = "shp_planejado"
        Me.shp_planejado.Size = New System.Drawing.Size(76, 13)
        Me.shp_planejado.TabIndex = 15
        Me.shp_planejado.Text = "PLANEJADO: "
        '
        'Refinamento
        '
        Me.Refinamento.Location = New System.Drawing.Point(96, 261)
        Me.Refinamento.Maximum = 50
        Me.Refinamento.Minimum = 5
        Me.Refinamento.Name = "Refinamento"
        Me.Refinamento.Size = New System.Drawing.Size(260, 42)
        Me.Refinamento.TabIndex = 17
        Me.Refinamento.Value = 10
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 261)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 18
        Me.Label3.Text = "Refinamento:"
        '
        'val_ref
        '
        Me.val_ref.AutoSize = True
        Me.val_ref.Location = New System.Drawing.Point(36, 278)
        Me.val_ref.Name = "val_ref"
        Me.val_ref.Size = New System.Drawing.Size(19, 13)
        Me.val_ref.TabIndex = 19
        Me.val_ref.Text = "10"
        Me.val_ref.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(371, 385)
        Me.ControlBox = False
        Me.Controls.Add(Me.val_ref)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Refinamento)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmp_exe)
        Me.Controls.Add(Me.cmp_plan)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Map1)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Eficiência da Aplicação"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.Refinamento, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Map1 As DotSpatial.Controls.Map
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents cmp_plan As System.Windows.Forms.ListBox
    Friend WithEvents cmp_exe As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents shp_executado As System.Windows.Forms.Label
    Friend WithEvents shp_planejado As System.Windows.Forms.Label
    Friend WithEvents Refinamento As System.Windows.Forms.TrackBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents val_ref As System.Windows.Forms.Label

End Class
