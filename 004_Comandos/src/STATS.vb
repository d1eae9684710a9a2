' Shows per-item statistics from DRENAGEM.LELEV in a grid and lets the user flag rows whose
' amplitude, variance or deviation exceeds a typed threshold. Atu_Lista builds a per-row bitmask
' and recolours or hides rows each time a filter checkbox, threshold text or the list-only option
' changes. destacar runs the same test and passes each exceeding row's hidden handle to
' DRENAGEM.colorir just before the form closes. Selecting a row passes its handle to DRENAGEM.Pan.
' The shared flags zoomLinha and selLinha are reset on load and then follow chkZoom and chkDtk;
' being Public Shared, their values outlive the form instance.
Option Explicit On

Imports System.Windows.Forms
Imports System.Resources

Public Class STATS
    ''' <summary>
    ''' Field initialisers run in the constructor, so I18n.Load is called before the Load handler
    ''' reads captions through I18n.TXT.
    ''' </summary>
    Public LNG As Boolean = AGK_Translation_Loader.I18n.Load()
    ''' <summary>
    ''' Created once for the class and reads the Comandos.Idioma resources from the assembly that
    ''' holds My.Resources.Idioma.
    ''' </summary>
    Private Shared rm As New Resources.ResourceManager("Comandos.Idioma", GetType(My.Resources.Idioma).Assembly)
    ''' <summary>
    ''' Looks ID up under Comandos.myCultureInfo; ResourceManager.GetString returns Nothing for an
    ''' unknown key. The Load handler takes its captions from I18n.TXT instead.
    ''' </summary>
    Public Shared Function TXT(ByVal ID As String) As String
        Dim er As String
        er = rm.GetString(ID, Comandos.myCultureInfo)
        Return er
    End Function
    ''' <summary>
    ''' Public Shared so other code can read the choice after the form is gone; chkZoom writes it.
    ''' </summary>
    Public Shared zoomLinha As Boolean = True
    ''' <summary>
    ''' Written by chkDtk and read the same way as zoomLinha.
    ''' </summary>
    Public Shared selLinha As Boolean = True

    Private Sub STATS_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        Me.Text = AGK_Translation_Loader.I18n.TXT("@STS_STATS")
        grFilters.Text = AGK_Translation_Loader.I18n.TXT("@STS_grFilters")
        chkAmp.Text = AGK_Translation_Loader.I18n.TXT("@STS_chkAmp")
        chkVar.Text = AGK_Translation_Loader.I18n.TXT("@STS_chkVar")
        chkDes.Text = AGK_Translation_Loader.I18n.TXT("@STS_chkDes")
        chkLis.Text = AGK_Translation_Loader.I18n.TXT("@STS_chkLis")
        chkDtk.Text = AGK_Translation_Loader.I18n.TXT("@STS_chkDtk")
        chkZoom.Text = AGK_Translation_Loader.I18n.TXT("@STS_chkZoom")
        Button1.Text = AGK_Translation_Loader.I18n.TXT("@STS_Button1")
        btnSair.Text = AGK_Translation_Loader.I18n.TXT("@STS_btnSair")

        ' Column indices are fixed by position: 3 amplitude, 7 variance, 8 deviation and 9 handle
        ' are the indices that Atu_Lista, destacar and the selection handler read.
        dgStats.ColumnCount = 10

        dgStats.Columns(0).Name = "AMOSTRAS"
        dgStats.Columns(1).Name = "MENOR"
        dgStats.Columns(2).Name = "MAIOR"
        dgStats.Columns(3).Name = "AMPLITUDE"
        dgStats.Columns(4).Name = "MÉDIA"
        dgStats.Columns(5).Name = "MODA"
        dgStats.Columns(6).Name = "MEDIANA"
        dgStats.Columns(7).Name = "VARIÂNCIA"
        dgStats.Columns(8).Name = "DESVIO"
        dgStats.Columns(9).Name = "HANDLE"
        ' The handle stays in the row as a cell value so Pan and colorir can use it, but the user
        ' never sees it.
        dgStats.Columns(9).Visible = False
        ' Both flags are forced back to True on every load, whatever the previous dialog left them
        ' as.
        selLinha = True
        zoomLinha = True
        Dim row As String()
        ' Each LELEV element must be indexable 0..9 in column order; a value CInt or CDbl cannot
        ' convert throws and ends the load part-way. Numbers are stored as rounded text in the
        ' current culture, so 5.004 becomes "5.00", and a threshold of 5 then does not count as
        ' exceeded.
        For Each lns As Object In DRENAGEM.LELEV
            row = New String() {CInt(lns(0)).ToString, CDbl(lns(1)).ToString("0.00"), CDbl(lns(2)).ToString("0.00"), CDbl(lns(3)).ToString("0.00"), CDbl(lns(4)).ToString("0.00"), CDbl(lns(5)).ToString("0.00"), CDbl(lns(6)).ToString("0.00"), CDbl(lns(7)).ToString("0.00"), CDbl(lns(8)).ToString("0.00"), CStr(lns(9))}
            Me.dgStats.Rows.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Escape with no modifier closes the form with Cancel, the same result as btnSair.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If Control.ModifierKeys = Keys.None Then
            ' determine what key was pressed 
            Select Case keyData
                ' if escape is pressed 
                Case Keys.Escape
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    Me.Close()
            End Select
        End If
        ' Base processing still runs for every key, including Escape after Close.
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' For each row, Resultados gets 1 if amplitude (col 3) exceeds txtAmp, 2 if variance (col 7)
    ''' exceeds txtVar, and 4 if deviation (col 8) exceeds txtDes. A bit counts only when its
    ''' checkbox is checked, its text is non-empty and the cell value is strictly greater. For
    ''' example, amplitude and deviation exceeding give 1+4=5.
    ''' </summary>
    Sub Atu_Lista()
        Dim Resultados As Double = 0
        For i As Integer = 0 To dgStats.Rows.Count - 1
            Resultados = 0

            Try
                If chkAmp.Checked = True Then
                    If txtAmp.Text <> "" Then
                        If Convert.ToDouble(dgStats.Rows.Item(i).Cells.Item(3).Value) > Convert.ToDouble(txtAmp.Text) Then Resultados += 1
                    End If
                End If
                ' Also reached when the checkbox is unchecked or the text is empty, so those cases
                ' clear an earlier red state.
                txtAmp.BackColor = Color.White
                txtAmp.ForeColor = Color.Black
            Catch ex As Exception
                txtAmp.BackColor = Color.Red
                txtAmp.ForeColor = Color.White
            End Try

            Try
                If chkVar.Checked = True Then
                    If txtVar.Text <> "" Then
                        If Convert.ToDouble(dgStats.Rows.Item(i).Cells.Item(7).Value) > Convert.ToDouble(txtVar.Text) Then Resultados += 2
                    End If
                End If
                txtVar.BackColor = Color.White
                txtVar.ForeColor = Color.Black
            Catch ex As Exception
                txtVar.BackColor = Color.Red
                txtVar.ForeColor = Color.White
            End Try

            Try
                If chkDes.Checked = True Then
                    If txtDes.Text <> "" Then
                        If Convert.ToDouble(dgStats.Rows.Item(i).Cells.Item(8).Value) > Convert.ToDouble(txtDes.Text) Then Resultados += 4
                    End If
                End If
                txtDes.BackColor = Color.White
                txtDes.ForeColor = Color.Black
            Catch ex As Exception
                txtDes.BackColor = Color.Red
                txtDes.ForeColor = Color.White
            End Try

            ' Undoes a hide from an earlier pass once the row exceeds any threshold again.
            If Resultados > 0 Then dgStats.Rows.Item(i).Visible = True

            ' Case 0 hides the row when chkLis asks for exceeding rows only; otherwise it restores
            ' plain black-on-white at row and cell level. Cell styles must be reset as well,
            ' because they override the row's default style.
            Select Case Resultados
                Case 0
                    If chkLis.Checked = True Then
                        dgStats.Rows.Item(i).Visible = False
                    Else
                        dgStats.Rows.Item(i).Visible = True
                        dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.White
                        dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                        dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.Black
                        dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.White

                        dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.Black
                        dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.White

                        dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.Black
                        dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.White
                    End If
                ' In cases 1 to 7 the row turns yellow and each exceeded column gets its own
                ' colour: amplitude Tomato, variance DarkBlue, deviation DarkGreen, all with white
                ' text. The other statistic cells stay yellow.
                Case 1
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Tomato

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.Yellow

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.Yellow

                Case 2
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Yellow

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.DarkBlue

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.Yellow

                Case 3
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Tomato

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.DarkBlue

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.Yellow

                Case 4
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Yellow

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.Yellow

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.DarkGreen

                ' Cells are assigned in a different order here, but the result follows the same
                ' scheme: bits 1 and 4 are set, so amplitude is Tomato and deviation DarkGreen.
                Case 5
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.DarkGreen

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Tomato

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.Yellow

                Case 6
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.Black
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Yellow

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.DarkGreen

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.DarkBlue

                Case 7
                    dgStats.Rows.Item(i).DefaultCellStyle.BackColor = Color.Yellow
                    dgStats.Rows.Item(i).DefaultCellStyle.ForeColor = Color.Black

                    dgStats.Rows.Item(i).Cells.Item(3).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(3).Style.BackColor = Color.Tomato

                    dgStats.Rows.Item(i).Cells.Item(7).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(7).Style.BackColor = Color.DarkBlue

                    dgStats.Rows.Item(i).Cells.Item(8).Style.ForeColor = Color.White
                    dgStats.Rows.Item(i).Cells.Item(8).Style.BackColor = Color.DarkGreen

            End Select
        Next
    End Sub
    ''' <summary>
    ''' Repeats Atu_Lista's bitmask without changing any colours, and ignores conversion errors, so
    ''' an invalid threshold simply adds nothing. Row visibility is not checked, so rows hidden by
    ''' chkLis are still passed on when they exceed a threshold.
    ''' </summary>
    Sub destacar()
        Dim Resultados As Double = 0
        For i As Integer = 0 To dgStats.Rows.Count - 1
            Resultados = 0

            Try
                If chkAmp.Checked = True Then
                    If txtAmp.Text <> "" Then
                        If Convert.ToDouble(dgStats.Rows.Item(i).Cells.Item(3).Value) > Convert.ToDouble(txtAmp.Text) Then Resultados += 1
                    End If
                End If
            Catch ex As Exception
            End Try

            Try
                If chkVar.Checked = True Then
                    If txtVar.Text <> "" Then
                        If Convert.ToDouble(dgStats.Rows.Item(i).Cells.Item(7).Value) > Convert.ToDouble(txtVar.Text) Then Resultados += 2
                    End If
                End If
            Catch ex As Exception
            End Try

            Try
                If chkDes.Checked = True Then
                    If txtDes.Text <> "" Then
                        If Convert.ToDouble(dgStats.Rows.Item(i).Cells.Item(8).Value) > Convert.ToDouble(txtDes.Text) Then Resultados += 4
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Any set bit is enough; the handle cell's raw Object value goes to DRENAGEM.colorir.
            If Resultados > 0 Then
                DRENAGEM.colorir(dgStats.Rows.Item(i).Cells.Item(9).Value)
            End If
        Next
    End Sub

    Private Sub DgStats_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgStats.CellContentClick
    End Sub

    Private Sub DgStats_SelectionChanged(sender As Object, e As EventArgs) Handles dgStats.SelectionChanged
        ' Stops when nothing is selected or the selected row has no handle, so Pan is never given
        ' Nothing.
        If dgStats.SelectedRows.Count = 0 OrElse dgStats.SelectedRows.Item(0).Cells.Item(9).Value Is Nothing Then Exit Sub
        ' Runs on every selection change, including arrow-key moves, so each change pans to that
        ' row's handle.
        DRENAGEM.Pan(dgStats.SelectedRows.Item(0).Cells.Item(9).Value.ToString)
    End Sub

    ''' <summary>
    ''' chkLis is enabled only while at least one of the three filters is checked; the whole grid is
    ''' then recomputed.
    ''' </summary>
    Private Sub ChkAmp_CheckedChanged(sender As Object, e As EventArgs) Handles chkAmp.CheckedChanged
        txtAmp.Enabled = chkAmp.Checked
        If chkAmp.Checked = True Or chkVar.Checked = True Or chkDes.Checked = True Then
            chkLis.Enabled = True
        Else
            chkLis.Enabled = False
        End If
        Atu_Lista()
    End Sub

    ''' <summary>
    ''' Same enable rule as ChkAmp_CheckedChanged, applied to the variance threshold.
    ''' </summary>
    Private Sub ChkVar_CheckedChanged(sender As Object, e As EventArgs) Handles chkVar.CheckedChanged
        txtVar.Enabled = chkVar.Checked
        If chkAmp.Checked = True Or chkVar.Checked = True Or chkDes.Checked = True Then
            chkLis.Enabled = True
        Else
            chkLis.Enabled = False
        End If
        Atu_Lista()
    End Sub

    ''' <summary>
    ''' Same enable rule again, applied to the deviation threshold.
    ''' </summary>
    Private Sub ChkDes_CheckedChanged(sender As Object, e As EventArgs) Handles chkDes.CheckedChanged
        txtDes.Enabled = chkDes.Checked
        If chkAmp.Checked = True Or chkVar.Checked = True Or chkDes.Checked = True Then
            chkLis.Enabled = True
        Else
            chkLis.Enabled = False
        End If
        Atu_Lista()
    End Sub

    Private Sub BtnSair_Click(sender As Object, e As EventArgs) Handles btnSair.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Updates the shared flag immediately rather than on close.
    ''' </summary>
    Private Sub ChkDtk_CheckedChanged(sender As Object, e As EventArgs) Handles chkDtk.CheckedChanged
        selLinha = chkDtk.Checked
    End Sub

    ''' <summary>
    ''' Same as ChkDtk_CheckedChanged, for zoomLinha.
    ''' </summary>
    Private Sub ChkZoom_CheckedChanged(sender As Object, e As EventArgs) Handles chkZoom.CheckedChanged
        zoomLinha = chkZoom.Checked
    End Sub

    ''' <summary>
    ''' Every keystroke re-filters the whole grid; partial input such as "-" fails to parse and
    ''' leaves the box red until the text parses as a number.
    ''' </summary>
    Private Sub TxtAmp_TextChanged(sender As Object, e As EventArgs) Handles txtAmp.TextChanged
        Atu_Lista()
    End Sub

    Private Sub TxtVar_TextChanged(sender As Object, e As EventArgs) Handles txtVar.TextChanged
        Atu_Lista()
    End Sub

    Private Sub TxtDes_TextChanged(sender As Object, e As EventArgs) Handles txtDes.TextChanged
        Atu_Lista()
    End Sub

    ''' <summary>
    ''' Toggling list-only switches rows with no set bit between hidden and shown plain.
    ''' </summary>
    Private Sub ChkLis_CheckedChanged(sender As Object, e As EventArgs) Handles chkLis.CheckedChanged
        Atu_Lista()
    End Sub

    ''' <summary>
    ''' Highlights the exceeding rows through colorir, then closes with Cancel, the same
    ''' DialogResult as btnSair, so callers cannot tell the two apart by the result.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        destacar()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
