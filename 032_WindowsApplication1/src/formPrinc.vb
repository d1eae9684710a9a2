' Reads image base names from info.txt and turns each "<name>.bmp" into a three-colour copy saved
' as "<name>-ExE.bmp". Gray pixels become white, other pixels become light green or red, and the
' green and red counts add up over all images. The totals are written to relatorio.txt as a Lisp
' setq line. formPiso shows progress while this runs. The whole run happens inside the Load
' handler and ends with End, so the main form never stays open.
Imports System.IO
Public Class formPrinc

    Sub analisePisoteio()

        Dim namefile As String

        'Abertura do FORM caixa de mensagem...

        Dim formMsg As formPiso
        formMsg = New formPiso
        ' Show and every later Label1 and Barra update use the VB default instance of formPiso,
        ' not formMsg.
        formPiso.Show()
        formPiso.Label1.Text = "Processando..."
        ' Update repaints at once, because the loop below blocks the message pump until the run
        ' ends.
        formPiso.Label1.Update()

        'Declaração Variáveis 
        Dim verdes, versaoSuperior, vermelho As Integer

        verdes = 0
        versaoSuperior = 0
        vermelho = 0

        Dim contador As Integer = 0
        Dim con2 As Integer = 1

        Dim myArray As Array
        ' Each line is a path without extension; ".bmp" is appended when it is opened.
        myArray = System.IO.File.ReadAllLines("C:\teltano\agrocad\Dados\info.txt")

        'Utiliza o nome da 1a. imagem para identificar o tamanho da imagem, que deve ser única.

        namefile = myArray(0) & ".bmp"

        Dim bmp As Bitmap = New Bitmap(namefile)

        Dim w = bmp.Width
        Dim h = bmp.Height
        bmp.Dispose()

        ' For example, a 640x480 first image gives 307200, which becomes the bar maximum.
        Dim naoVerificado As Integer = w * h

        Dim passadoAt As Date = Now()


        'Configura Tamanho da Barra de progresso

        formPiso.Barra.Minimum = 0
        formPiso.Barra.Maximum = naoVerificado

        ' Opening and closing the writer truncates the report, so the appending writer below
        ' starts from an empty file.
        Dim writer = New System.IO.StreamWriter("C:\teltano\agrocad\Dados\relatorio.txt")
        writer.Close()
        Dim objW As StreamWriter = New StreamWriter("C:\teltano\agrocad\Dados\relatorio.txt", True)

        Try
        Dim can As Boolean
        can = False
        For Each linha2 As String In myArray
            formPiso.Label1.Text = "Analisando a Eficiência da Execução..."
            formPiso.Label1.Update()
            ' con2 keeps counting across images, so Math.Min holds Value at Maximum once it passes
            ' the first image's pixel count.
            formPiso.Barra.Value = Math.Min(con2, formPiso.Barra.Maximum)
            formPiso.Barra.Update()

            Dim par As Bitmap
            Dim dat As System.Drawing.Imaging.BitmapData
            Dim pixels() As Integer ' the pixel array (to modify it)

            par = New Bitmap(linha2 + ".bmp")
            ' Locking as Format32bppArgb gives one Integer per pixel, so width*height Integers
            ' cover the image.
            dat = par.LockBits(CType(New Rectangle(0, 0, par.Width, par.Height), System.Drawing.Rectangle), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
            ReDim pixels(0 To dat.Width * dat.Height - 1)
            Runtime.InteropServices.Marshal.Copy(dat.Scan0, pixels, 0, pixels.Length)

            Dim red, green, blue As Integer
            Dim corPixel As System.Drawing.Color
            For x As UInteger = 0 To pixels.Length - 1
                ' The bar is redrawn only every 1000 pixels.
                If (con2 Mod 1000 = 0) Then
                    formPiso.Barra.Value = Math.Min(con2, formPiso.Barra.Maximum)
                    formPiso.Barra.Update()
                End If

                ' red takes the B component and blue takes R, but the tests below give the same
                ' result either way.
                red = Color.FromArgb(pixels(x)).B
                green = Color.FromArgb(pixels(x)).G
                blue = Color.FromArgb(pixels(x)).R

                ' Gray pixels become white and are not counted.
                If (red = green And green = blue) Then
                    corPixel = System.Drawing.Color.White
                Else
                    ' For example, (10,200,30) is counted as green, while any non-gray pixel with
                    ' G = 255, such as (0,255,0), is counted as red.
                    If (green <> 255) Then
                        corPixel = System.Drawing.Color.LightGreen
                        verdes = verdes + 1
                    Else
                        corPixel = System.Drawing.Color.Red
                        vermelho = vermelho + 1
                    End If
                End If
                pixels(x) = corPixel.ToArgb
                con2 = con2 + 1

            Next
            formPiso.Label1.Text = "Gravando Arquivos..."
            formPiso.Label1.Update()
            ' The changed pixels must go back into the locked buffer before UnlockBits, or the
            ' saved file keeps the original colours.
            Runtime.InteropServices.Marshal.Copy(pixels, 0, dat.Scan0, pixels.Length)
            par.UnlockBits(dat)
            par.Save(linha2 + "-ExE.bmp")
            par.Dispose()
        Next

        ' For example, 1200 green and 35 red pixels give "(setq FINAL (list 1200 35))".
        objW.WriteLine("(setq FINAL (list " & verdes & " " & vermelho & "))")

        Finally
            ' Finally closes the report even if an image fails to load.
            objW.Close()
        End Try
        End
    End Sub

    Private Sub formPrinc_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call analisePisoteio()

    End Sub

    Private Sub ProgressBar1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub formPrinc_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

    End Sub

    Private Sub formPrinc_Leave(sender As Object, e As EventArgs)

    End Sub

    Private Sub formPrinc_FormClosing(sender As Object, e As FormClosingEventArgs)

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs)

    End Sub

    Private Sub formPrinc_FormClosing_1(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub
End Class
