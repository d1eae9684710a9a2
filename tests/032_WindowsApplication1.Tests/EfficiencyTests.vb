Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class EfficiencyTests

    ' Pixels left to right: green 100, grey (neutral), green 100 (both counted green), green 255 (counted red).
    <Fact>
    Public Sub CountsGreenAndRedPixelsAndRecolours()
        Dim work As String = NewScratch()
        ' This program uses a "Dados" folder for info.txt and relatorio.txt rather than "data".
        Dim data As String = Path.Combine(work, "C:", "teltano", "agrocad", "Dados")
        Directory.CreateDirectory(data)
        Using bmp As New Bitmap(4, 1)
            bmp.SetPixel(0, 0, Color.FromArgb(0, 100, 0))
            ' Grey goes into neither count, yet it is still recoloured (white below).
            bmp.SetPixel(1, 0, Color.FromArgb(128, 128, 128))
            bmp.SetPixel(2, 0, Color.FromArgb(0, 100, 0))
            bmp.SetPixel(3, 0, Color.FromArgb(0, 255, 0))
            bmp.Save(Path.Combine(work, "img1.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        File.WriteAllLines(Path.Combine(data, "info.txt"), {"img1"})

        Run("WindowsApplication1_032.exe", work)

        ' The counts are green then red: 2 green (columns 0 and 2) and 1 red (column 3, green
        ' 255). Grey is left out of both.
        Assert.Equal("(setq FINAL (list 2 1))", File.ReadAllText(Path.Combine(data, "relatorio.txt")).Trim())
        ' The output takes the input's base name plus "-ExE.bmp" and is written in the working
        ' directory.
        Using result As New Bitmap(Path.Combine(work, "img1-ExE.bmp"))
            Assert.Equal(Color.LightGreen.ToArgb(), result.GetPixel(0, 0).ToArgb())
            Assert.Equal(Color.White.ToArgb(), result.GetPixel(1, 0).ToArgb())
            Assert.Equal(Color.LightGreen.ToArgb(), result.GetPixel(2, 0).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), result.GetPixel(3, 0).ToArgb())
        End Using
    End Sub
End Class
