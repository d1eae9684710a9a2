Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class TramplingTests

    ' One pixel a column: blue 30 (trampled), 100 (partly), 200 (trampled), 255 (intact); two rows.
    <Fact>
    Public Sub ClassifiesEachPixelAndWritesTheReport()
        Dim work As String = NewScratch()
        ' Through MONO_IOMAP the program's c:\ paths resolve here. This is the folder where it
        ' reads info.txt and writes relatorio.txt.
        Dim data As String = Path.Combine(work, "c:", "teltano", "agrocad", "data")
        Directory.CreateDirectory(data)
        Using bmp As New Bitmap(4, 2)
            Dim blues() As Integer = {30, 100, 200, 255}
            For x = 0 To 3
                For y = 0 To 1
                    ' With three arguments FromArgb gives alpha 255 and zero red and green, so
                    ' each column holds one blue level twice.
                    bmp.SetPixel(x, y, Color.FromArgb(0, 0, blues(x)))
                Next
            Next
            bmp.Save(Path.Combine(work, "img1.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        ' Each line names an image: "img1" is read as img1.bmp from the working directory, and the
        ' result is written as img1-PiS.bmp.
        File.WriteAllLines(Path.Combine(data, "info.txt"), {"img1"})

        Run("WindowsApplication1_017.exe", work)

        ' Matched against the pixels, the first three counts are intact 2 (blue 255), trampled 4
        ' (blue 30 and 200) and partly 2 (blue 100). The fourth count is 0 in both tests.
        Assert.Equal("(setq FINAL (list 2 4 2 0))", File.ReadAllText(Path.Combine(data, "relatorio.txt")).Trim())
        Using result As New Bitmap(Path.Combine(work, "img1-PiS.bmp"))
            Assert.Equal(Color.Red.ToArgb(), result.GetPixel(0, 0).ToArgb())
            Assert.Equal(Color.DarkOrange.ToArgb(), result.GetPixel(1, 1).ToArgb())
            Assert.Equal(Color.LightGreen.ToArgb(), result.GetPixel(3, 0).ToArgb())
        End Using
    End Sub

    ' Blue 0 with green 30 is trampled (red); blue 100 is partly trampled (yellow).
    <Fact>
    Public Sub GreenOnlyTrampledPixelCountsAsRed()
        Dim work As String = NewScratch()
        Dim data As String = Path.Combine(work, "c:", "teltano", "agrocad", "data")
        Directory.CreateDirectory(data)
        Using bmp As New Bitmap(2, 1)
            ' This pixel has no blue at all, only green 30, yet it lands in the trampled count.
            bmp.SetPixel(0, 0, Color.FromArgb(0, 30, 0))
            bmp.SetPixel(1, 0, Color.FromArgb(0, 0, 100))
            bmp.Save(Path.Combine(work, "img1.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        File.WriteAllLines(Path.Combine(data, "info.txt"), {"img1"})

        Run("WindowsApplication1_017.exe", work)

        ' The counts are 0 intact, 1 trampled (the green pixel) and 1 partly (blue 100).
        Assert.Equal("(setq FINAL (list 0 1 1 0))", File.ReadAllText(Path.Combine(data, "relatorio.txt")).Trim())
    End Sub
End Class
