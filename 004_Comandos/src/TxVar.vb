' Reads a comma-separated text file into the grid, one row per line and one cell per field, and
' lets the user pick rows by clicking. A two-row pick can be extended by its spacing. The button
' then stores the first three cells of each picked row as X, Y, Z points in the shared collection.
' ModeloTXVAR takes such a collection and, when it holds at least three points, creates a TIN
' surface and adds them as its vertices inside nested transactions. Points accumulate across uses
' of the form, since nothing here clears the shared collection.
Imports System
Imports System.IO
Imports System.Linq
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports DORLATIA_Translation_Loader

Public Class TxVar
    ''' <summary>
    ''' Shared, so points added by Button1_Click stay available after the form closes; this file
    ''' only ever adds to it.
    ''' </summary>
    Public Shared DORLATIA_TXVAR_POINTS As New Point3dCollection
    Public LNG As Boolean = I18n.Load()

    Private Sub botaoFechar_Click(sender As Object, e As EventArgs) Handles botaoFechar.Click
        Me.Grid.Rows.Add()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape with no modifier cancels and closes the form; the base call still runs so other keys
    ''' behave normally.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'permite fechar o formulário no meio da execução
        If Control.ModifierKeys = 0 AndAlso keyData = Keys.Escape Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Private Sub TxVar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim arquivoTextoTaxas As String = "F:\CIVIL 3D\Aula 001\Pontos GPS II.txt"
            Dim linha As Integer = 0
            ' Backslashes are swapped for the platform separator only for the existence check; the
            ' reader opens the path as written.
            If (System.IO.File.Exists(arquivoTextoTaxas.Replace("\"c, IO.Path.DirectorySeparatorChar)) = True) Then
                Using objReader As New System.IO.StreamReader(arquivoTextoTaxas)
                ' Peek returns -1 at end of stream, so every line is read, and an empty line still
                ' yields one empty field.
                Do While objReader.Peek() <> -1
                    Dim words As String() = objReader.ReadLine().Split(New Char() {","c})
                    ' The first line sets the column count; a later line with more fields
                    ' widens it.
                    If linha = 0 OrElse words.Count > Me.Grid.ColumnCount Then
                        Me.Grid.ColumnCount = words.Count
                    End If
                    Me.Grid.Rows.Add()
                    Dim coluna As Integer = 0
                    Dim word As String
                    For Each word In words
                        ' Fields fill cells by position, so a line with fewer fields than the
                        ' column count leaves its trailing cells empty.
                        Me.Grid.Rows.Item(linha).Cells(coluna).Value = word
                        coluna += 1
                    Next word
                    linha += 1
                Loop
                End Using
            Else
                MessageBox.Show("Não foi possível ler o arquivo de transferência...")
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    Private Sub Grid_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles Grid.CellMouseClick
        'Cria a seleção por proximidade das linhas
        If Me.Grid.SelectedRows.Count > 1 Then
            ' The gap between the first two selected rows becomes the step, and selection then
            ' repeats from the last entry in SelectedRows to the end; e.g. indices 7 and 4 give a
            ' step of 3, so from row 4 the rows 4, 7, 10 and onward are selected.
            Dim diferenca As Integer = Me.Grid.SelectedRows(0).Index - Me.Grid.SelectedRows(1).Index
            Dim primeiraLinha As Integer = Me.Grid.SelectedRows(Me.Grid.SelectedRows.Count - 1).Index
            Dim ultimaLinha As Integer = Me.Grid.SelectedRows(Me.Grid.SelectedRows.Count - 1).Index
            For x = ultimaLinha To Me.Grid.RowCount - 1 Step diferenca
                Me.Grid.Rows(x).Selected = True
            Next
        End If
    End Sub

    Private Sub Grid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles Grid.CellClick
        ' Any cell click selects its whole row, so Button1_Click sees that row as picked.
        Me.Grid.CurrentRow.Selected = True
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The loop stops at Rows.Count - 2, so the last grid row is never read.
        For x = 0 To Grid.Rows.Count - 2
            If Me.Grid.Rows(x).Selected = True Then
                ' Cell values are converted to Double implicitly, so a non-numeric field in the
                ' first three columns throws here.
                DORLATIA_TXVAR_POINTS.Add(New Point3d(Me.Grid.Rows(x).Cells(0).Value, Me.Grid.Rows(x).Cells(1).Value, Me.Grid.Rows(x).Cells(2).Value))
            End If
        Next
        Me.Close()
    End Sub
    ''' <summary>
    ''' Needs an active Civil document whose surface styles include "TERRENO".
    ''' </summary>
    Public Sub ModeloTXVAR(ByRef points As Point3dCollection)
        Dim cDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ed = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Using tr As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()

        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim db = doc.Database
        Dim ed2 = doc.Editor

        Using tr2 As Transaction = db.TransactionManager.StartTransaction()
            Try
                ' With fewer than three points no surface is created and the transaction still
                ' commits.
                If points.Count >= 3 Then
                    Dim nomeSuperficie As String = "Levantamento"
                    Dim surfStyle As ObjectId = cDoc.Styles.SurfaceStyles("TERRENO")
                    Dim tinSurfaceID As ObjectId = TinSurface.Create(nomeSuperficie, surfStyle)
                    Dim obj As DBObject = tinSurfaceID.GetObject(OpenMode.ForWrite)
                    CType(obj, TinSurface).AddVertices(points)
                End If
                tr2.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ed2.WriteMessage(ex.ToString)
                tr2.Abort()
            End Try
        End Using
        tr.Commit()
        End Using
    End Sub

    Private Sub Grid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles Grid.CellContentClick

    End Sub
End Class
