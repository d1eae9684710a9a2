' Defines a modal dialog and an AutoCAD command that trace a climbing path across the first Civil
' 3D TIN surface in the active drawing. The dialog's text boxes copy the minimum slope, maximum
' slope and step into shared string fields. Its Simulate button sets the shared RODAR flag and
' closes the dialog. The DESCARGA command shows the dialog and, only if RODAR is set, asks for a
' start point and repeatedly searches around the current point for a higher point whose slope is
' in range. The points it collects are drawn in model space as a DBPoint at the start plus a 2D
' polyline.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports System.Math
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Colors
Imports AGK_Translation_Loader



<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form


    Public Shared MIN_SL As String = "2"
    Public Shared MAX_SL As String = "7"
    Public Shared VL_PASSO As String = "2"
    Public Shared LELEV As New List(Of Object())
    Public Shared olwp As New Autodesk.AutoCAD.DatabaseServices.Polyline
    ''' <summary>
    ''' Only the Simulate button sets this to True. Closing the dialog any other way leaves it
    ''' False, and the command then skips both the search and the drawing.
    ''' </summary>
    Public Shared RODAR As Boolean = False
    Public LNG As Boolean = True

    ''' <summary>
    ''' RODAR is shared, so it is reset here to clear a True left over from an earlier run.
    ''' </summary>
    Public Sub New()
        ' Carrega o arquivo de tradução via biblioteca centralizada
        LNG = AGK_Translation_Loader.I18n.Load()
        RODAR = False
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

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
        Me.DMIN = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.DMAX = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.PASSO = New System.Windows.Forms.TextBox()
        Me.SIMULAR = New System.Windows.Forms.Button()
        Me.sair = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'DMIN
        '
        Me.DMIN.Location = New System.Drawing.Point(152, 15)
        Me.DMIN.Margin = New System.Windows.Forms.Padding(4)
        Me.DMIN.Name = "DMIN"
        Me.DMIN.Size = New System.Drawing.Size(39, 22)
        Me.DMIN.TabIndex = 0
        Me.DMIN.Text = "2"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 18)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Declividade Mínima"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(200, 18)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(20, 17)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "%"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(200, 50)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 17)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "%"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 50)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(132, 17)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Declividade Máxima"
        '
        'DMAX
        '
        Me.DMAX.Location = New System.Drawing.Point(152, 47)
        Me.DMAX.Margin = New System.Windows.Forms.Padding(4)
        Me.DMAX.Name = "DMAX"
        Me.DMAX.Size = New System.Drawing.Size(39, 22)
        Me.DMAX.TabIndex = 3
        Me.DMAX.Text = "7"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(145, 85)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(51, 17)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "metros"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 85)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(47, 17)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Passo"
        '
        'PASSO
        '
        Me.PASSO.Location = New System.Drawing.Point(80, 81)
        Me.PASSO.Margin = New System.Windows.Forms.Padding(4)
        Me.PASSO.Name = "PASSO"
        Me.PASSO.Size = New System.Drawing.Size(56, 22)
        Me.PASSO.TabIndex = 6
        Me.PASSO.Text = "10"
        '
        'SIMULAR
        '
        Me.SIMULAR.Location = New System.Drawing.Point(13, 129)
        Me.SIMULAR.Margin = New System.Windows.Forms.Padding(4)
        Me.SIMULAR.Name = "SIMULAR"
        Me.SIMULAR.Size = New System.Drawing.Size(100, 32)
        Me.SIMULAR.TabIndex = 9
        Me.SIMULAR.Text = "Simular"
        Me.SIMULAR.UseVisualStyleBackColor = True
        '
        'sair
        '
        Me.sair.Location = New System.Drawing.Point(130, 129)
        Me.sair.Margin = New System.Windows.Forms.Padding(4)
        Me.sair.Name = "sair"
        Me.sair.Size = New System.Drawing.Size(100, 32)
        Me.sair.TabIndex = 10
        Me.sair.Text = "Sair"
        Me.sair.UseVisualStyleBackColor = True
        '
        'DRENAGEM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(243, 174)
        Me.ControlBox = False
        Me.Controls.Add(Me.sair)
        Me.Controls.Add(Me.SIMULAR)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.PASSO)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.DMAX)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DMIN)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "DRENAGEM"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DRENAGEM"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DMIN As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents DMAX As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PASSO As System.Windows.Forms.TextBox
    Friend WithEvents SIMULAR As System.Windows.Forms.Button
    Friend WithEvents sair As System.Windows.Forms.Button

    ''' <summary>
    ''' TXT looks up an ID in the Comandos.Idioma resource set using myCultureInfo.
    ''' </summary>
    Private Shared rm As System.Resources.ResourceManager = New System.Resources.ResourceManager("Comandos.Idioma", GetType(My.Resources.Idioma).Assembly)

    Public Shared Function TXT(ID As String) As String
        Return rm.GetString(ID, myCultureInfo)
    End Function

    Private Sub SIMULAR_Click(sender As Object, e As EventArgs) Handles SIMULAR.Click
        RODAR = True
        ' Closing returns control to ShowDialog in cfree, which then checks RODAR.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each edit copies the raw text into the shared field that the command reads; nothing is
    ''' validated here.
    ''' </summary>
    Private Sub DMIN_TextChanged(sender As Object, e As EventArgs) Handles DMIN.TextChanged
        MIN_SL = DMIN.Text
    End Sub

    Private Sub DMAX_TextChanged(sender As Object, e As EventArgs) Handles DMAX.TextChanged
        MAX_SL = DMAX.Text
    End Sub

    ''' <summary>
    ''' Collects points inside the first transaction and writes entities in a second transaction,
    ''' opened only after the first is disposed.
    ''' </summary>
    <CommandMethod("DESCARGA")>
    Public Sub cfree()

        Dim civDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim adDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim tr As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = adDoc.Editor
        Dim displayPtCollection As New Point3dCollection()

        Dim db As Database = adDoc.Database

        Dim tinSurf As TinSurface
        Dim idSurfTin As ObjectId

        Try

            Dim objform = New DRENAGEM
            objform.ShowDialog()

            If RODAR = True Then

                ' Always takes the first surface in the drawing. If there is none, Item(0) throws
                ' and the Catch below writes the message.
                idSurfTin = civDoc.GetSurfaceIds().Item(0)
                tinSurf = idSurfTin.GetObject(OpenMode.ForWrite)

                tinSurf.GetGeneralProperties()

                Dim pOptions1 As New PromptPointOptions("")
                pOptions1.AllowNone = False
                pOptions1.Message = I18n.TXT(("@cmd_string52")) & " "
                Dim pRes As PromptPointResult = ed.GetPoint(pOptions1)
                ' Cancelling the prompt leaves through Finally, which disposes tr uncommitted, and
                ' skips the drawing step.
                If pRes.Status <> PromptStatus.OK Then Exit Sub
                Dim pPoints As Point3d = pRes.Value

                ' The picked Z is replaced by the surface elevation, so every slope is measured
                ' against the terrain.
                Dim p0 As New Point3d(pPoints.X, pPoints.Y, tinSurf.FindElevationAtXY(pPoints.X, pPoints.Y))
                Dim sinit As New Point3d
                Dim sproc As New Point3d
                Dim p As New Point2d

                Dim findz As Boolean = True

                Dim zinit As Double = p0.Z
                Dim zproc As Double = 0
                Dim DistXY As Double = 0
                Dim declividadePerc As Double = 0
                sinit = p0
                sproc = p0

                ' Runs at most 551 steps. A point of (0,0,0) marks "nothing found", so each pass
                ' stores the previous pass's result first; on the first pass that result is the
                ' start point itself.
                For k = 0 To 550

                    Dim ang As Double = 0

                    If Not (sproc.X = 0 And sproc.Y = 0 And sproc.Z = 0) Then
                        displayPtCollection.Add(sproc)
                    End If

                    sproc = New Point3d(0, 0, 0)
                    findz = True

                    ' Sweeps angles upward from 0 around the current point and keeps the first
                    ' candidate that is higher and within the slope range.
                    While findz = True

                        p = PolarPoints(New Point2d(p0.X, p0.Y), ang, Convert.ToDouble(VL_PASSO))


                        If taDentro(tinSurf, p) Then

                            zproc = tinSurf.FindElevationAtXY(p.X, p.Y)
                            ' Only rising candidates count, so the trace climbs. Example: a
                            ' candidate 2 m away and 0.1 higher gives 0.1 / 2 * 100 = 5%, which
                            ' the default 2 to 7% range accepts.
                            If zproc > zinit Then
                                sinit = New Point3d(p.X, p.Y, zproc)
                                Dim difz As Double = Abs(zproc - zinit)
                                DistXY = p.GetDistanceTo(New Point2d(p0.X, p0.Y))

                                declividadePerc = (difz / DistXY) * 100

                                If declividadePerc >= Convert.ToDouble(MIN_SL) And declividadePerc <= Convert.ToDouble(MAX_SL) Then
                                    sproc = sinit
                                    findz = False
                                End If

                            End If

                            ' 0.04363323129985824 rad is 2.5 degrees, so about 145 directions are
                            ' tried before ang passes 2π and the sweep gives up.
                            ang += 0.04363323129985824

                            If ang > (2 * PI) Then findz = False

                        Else

                            ' One candidate that taDentro rejects ends the whole sweep at once,
                            ' even if later directions would lie on the surface.
                            findz = False

                        End If

                    End While

                    ' With no acceptable point the trace stops. Otherwise the found point becomes
                    ' the centre and the reference elevation for the next step.
                    If sproc.X = 0 And sproc.Y = 0 And sproc.Z = 0 Then Exit For
                    p0 = sproc
                    zinit = p0.Z

                Next

                ' Needed only when all 551 steps succeed, because the last point found would
                ' otherwise never be stored.
                If Not (sproc.X = 0 And sproc.Y = 0 And sproc.Z = 0) Then
                    displayPtCollection.Add(sproc)
                End If

            End If

            tr.Commit()

        Catch ex As Exception
            ed.WriteMessage(ex.Message)
            tr.Abort()
        Finally
            tr.Dispose()
        End Try

        ' Drawing happens in a fresh transaction on the same database, after the search
        ' transaction has been disposed.
        If RODAR = True Then

            Using trans1 As Transaction = db.TransactionManager.StartTransaction()

                Dim bt As BlockTable = CType(trans1.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)

                Dim btr As BlockTableRecord = CType(trans1.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)

                Try

                    ' The DBPoint marks the start point. If the collection were empty, indexing
                    ' would throw and the Catch would write the message.
                    Dim minP As New Point3d(displayPtCollection(0).X, displayPtCollection(0).Y, displayPtCollection(0).Z)

                    Dim dbp As DBPoint = New DBPoint(minP)

                    btr.AppendEntity(dbp)
                    trans1.AddNewlyCreatedDBObject(dbp, True)

                    Using pline As New Polyline()

                        For i As Integer = 0 To displayPtCollection.Count - 1 Step 1

                            ' Vertices drop Z, so the polyline shows only the plan route; zero
                            ' widths and bulge give straight segments.
                            pline.AddVertexAt(i, New Point2d(displayPtCollection(i).X, displayPtCollection(i).Y), 0.0, 0.0, 0.0)

                        Next

                        btr.AppendEntity(pline)
                        trans1.AddNewlyCreatedDBObject(pline, True)

                    End Using

                    trans1.Commit()

                    Exit Sub

                Catch ex As Exception
                    ed.WriteMessage(ex.Message)
                    trans1.Abort()
                    Exit Sub
                End Try

            End Using

        End If

    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Escape without modifier keys closes the dialog as cancelled, leaving RODAR False so the
        ' command does nothing.
        If System.Windows.Forms.Control.ModifierKeys = 0 AndAlso keyData = System.Windows.Forms.Keys.Escape Then
            DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Copies the step text into shared VL_PASSO, which the command converts and passes to
    ''' PolarPoints with each angle.
    ''' </summary>
    Private Sub PASSO_TextChanged(sender As Object, e As EventArgs) Handles PASSO.TextChanged
        VL_PASSO = PASSO.Text
    End Sub

    ''' <summary>
    ''' Replaces the designer's Portuguese captions with strings from I18n. The two % labels keep
    ''' their designer text.
    ''' </summary>
    Private Sub DRENAGEM_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = I18n.TXT("@cmd_DRENAGEM")
        Label1.Text = I18n.TXT("@cmd_Label1")
        Label4.Text = I18n.TXT("@cmd_Label4")
        Label6.Text = I18n.TXT("@cmd_Label6")
        Label5.Text = I18n.TXT("@cmd_Label5")
        sair.Text = I18n.TXT("@cmd_sair")
        SIMULAR.Text = I18n.TXT("@cmd_SIMULAR")
    End Sub
End Class
