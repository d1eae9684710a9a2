' Recolors a series of bitmaps into trampling classes when the form loads, and counts pixels per
' class across all of them. Each line of info.txt is a bitmap path without extension. Each
' recolored copy is saved with a "-PiS" suffix, while formPiso shows the step, the progress and
' the estimated remaining time. The report file is emptied first and gets one summary line after
' the last image, and End then terminates the process.
Imports System.IO


Public Class formPrinc
    Public arg1 As String
    Public arg2 As String
    Public arg3 As String


    'CODIGO DE ANALISE DE PISOTEIO....
    Public Sub analisePisoteio()
        Dim formX As New formPiso
        formPiso.Show()
        formPiso.Label1.Text = "Processando..."
        formPiso.Label1.Update()

        Dim r As Integer
        Dim v As Integer
        Dim a As Integer
        Dim c As Color

        Dim vermelho As Integer = 0
        Dim amarelo As Integer = 0
        Dim languida As Integer = 0
        Dim intacta As Integer = 0

        Dim b As String
        Dim t As Integer
        Dim i As Integer

        i = 1

        ' t is the line count, and it sets both the progress range and the step total.
        Dim API_Text() As String = System.IO.File.ReadAllLines("c:\teltano\agrocad\data\info.txt")
        t = API_Text.Length
        Dim startimg As String = API_Text(0) & ".bmp"

        ' The first image's size is reused for every image, so each later bitmap must be at least
        ' this large or GetPixel throws.
        Dim bmp1 As Bitmap = New Bitmap(startimg)
        Dim largura As Integer = bmp1.Width
        Dim altura As Integer = bmp1.Height

        Dim anterior As DateTime = Now
        formPiso.Barra.Minimum = 0
        formPiso.Barra.Maximum = t

        ' Creating and closing the writer truncates the report, so the append-mode writer below
        ' starts from an empty file.
        Dim objWriter2 As New System.IO.StreamWriter("c:\teltano\agrocad\data\relatorio.txt")
        objWriter2.Close()

        Dim objWriter As New System.IO.StreamWriter("c:\teltano\agrocad\data\relatorio.txt", True)
        formPiso.labelTempo.Text = "Calculando o tempo estimado..."
        formPiso.labelTempo.Update()

        For Each b In API_Text

            ' Update repaints at once, since this loop blocks the UI thread.
            formPiso.Label1.Text = "Analisando o Pisoteio (" + "Passo " + CStr(i) + " de " + CStr(t) + ")"
            formPiso.Label1.Update()
            formPiso.Barra.Value = i
            formPiso.Barra.Update()


            Dim bmp As Bitmap = New Bitmap(b & ".bmp")


            For lin = 0 To largura - 1
                For col = 0 To altura - 1
                    c = bmp.GetPixel(lin, col)

                    ' r holds the blue channel, v the green channel and a the red channel.
                    r = c.B
                    c = bmp.GetPixel(lin, col)

                    v = c.G
                    c = bmp.GetPixel(lin, col)

                    a = c.R

                    '         1         2         3         4         5         6         7            
                    '1234567890123456789012345678901234567890123456789012345678901234567890123456789
                    'pintar matriz bitmap
                    Select Case r
                        Case 1 To 60
                            c = Color.Red
                            vermelho = vermelho + 1
                        Case 61 To 120
                            c = Color.DarkOrange
                            amarelo = amarelo + 1
                        Case 121 To 254
                            c = Color.Orange
                            vermelho = vermelho + 1
                        Case 255
                            c = Color.LightGreen
                            intacta = intacta + 1
                        Case Else
                            Select Case v
                                Case 1 To 60
                                    c = Color.Red

                                    vermelho = vermelho + 1
                                Case 61 To 254
                                    c = Color.DarkOrange
                                    amarelo = amarelo + 1
                                Case 255
                                    c = Color.LightGreen
                                    intacta = intacta + 1
                                Case Else
                                    ' Red 255 with blue and green at 0 matches neither branch, so
                                    ' c keeps the original color and nothing is counted.
                                    If a > 0 And a < 255 Then
                                        c = Color.Red
                                        vermelho = vermelho + 1
                                    ElseIf a = 0 And v = 0 And r = 0 Then
                                        c = Color.White
                                    End If
                            End Select
                    End Select

                    ' Each pixel is read before it is overwritten and is never read again, so
                    ' writing in place doesn't affect later pixels.
                    bmp.SetPixel(lin, col, c)
                Next
            Next

            bmp.Save(b & "-PiS.bmp")
            bmp.Dispose()

            Dim atual As DateTime = Now
            Dim ts As TimeSpan = atual - anterior
            ' A loop-local Dim without an initializer keeps its value between iterations, so this
            ' accumulates whole seconds over all images so far.
            Dim totalsegundos As Integer
            totalsegundos = totalsegundos + CInt(Math.Floor(ts.TotalSeconds))

            Dim tempMedio As Decimal
            ' For example, 10 s for image 1 gives 10, and 14 s more for image 2 gives (10 +
            ' 24/2)/2 = 11.
            If i = 1 Then tempMedio = totalsegundos Else tempMedio = (tempMedio + totalsegundos / i) / 2

            Dim totalMinutos As Decimal
            ' This value is in seconds, not minutes: with 11 and t=400 at i=2 it is 4378, which is
            ' shown as 1h 12min 58s.
            totalMinutos = tempMedio * (t - i)


            Dim horas As Integer
            horas = Fix(totalMinutos / 3600)

            Dim minutos As Integer
            minutos = Math.Truncate((totalMinutos - horas * 3600) / 60)

            Dim segundos As Integer
            segundos = totalMinutos - ((horas * 3600) + (minutos * 60))

            If horas > 0 Then
                formPiso.labelTempo.Text = "Tempo restante: " & horas & "h " & minutos & "min " & segundos & "s"
            Else
                formPiso.labelTempo.Text = "Tempo restante: " & minutos & "min " & segundos & "s"
            End If

            formPiso.labelTempo.Update()

            ' Resetting anterior limits each ts to a single image.
            anterior = atual
            i = i + 1
        Next

        ' FINAL lists intacta, vermelho, amarelo and languida, in that order.
        objWriter.WriteLine("(setq FINAL (list " & intacta & " " & vermelho & " " & amarelo & " " & languida & "))")
        objWriter.Close()

        End
    End Sub
    'FIM DO CODIGO DE ANALISE DE PISOTEIO....





    ' Return the tokens in a string array.
    Public Function GetCommandLineArgs() As String()
        ' Use a space to separate arguments.
        Dim spaceString As String = " "

        ' Return the command line arguments as an array.
        Return Command().Split(spaceString.ToCharArray)
    End Function

    Private Sub formPrinc_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The analysis runs synchronously here and ends in End, so Load never returns.
        analisePisoteio()
    End Sub

    Private Sub ProgressBar1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub formPrinc_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown

    End Sub

    Private Sub formPrinc_Leave(sender As Object, e As System.EventArgs)
    End Sub

    Private Sub formPrinc_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub formPrinc_FormClosing_1(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub
End Class
