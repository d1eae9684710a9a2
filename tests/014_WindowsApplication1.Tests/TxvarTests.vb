' Runs WindowsApplication1_014.exe as a process (mono, MONO_IOMAP=all) in a scratch working directory that
' holds c:\Teltano\agrocad\data\txvar.xlsx made here with EPPlus, then reads back txvar.txt and retorno.txt.
Public Class TxvarTests

    ''' <summary>
    ''' Each test calls this first and deletes the returned root only at its end, after all its
    ''' assertions have passed.
    ''' </summary>
    Private Shared Function Scratch() As String
        Dim dir As String = NewScratch()
        ' Mono maps the backslashes but keeps the letter case as written: the workbook is read from
        ' c:\Teltano\agrocad\data and the lists are written to C:\teltano\agrocad\data.
        Directory.CreateDirectory(Path.Combine(dir, "c:", "Teltano", "agrocad", "data"))
        Directory.CreateDirectory(Path.Combine(dir, "C:", "teltano", "agrocad", "data"))
        Return dir
    End Function

    ''' <summary>
    ''' Path under the lower-case c:\Teltano folder, where the test writes the workbook the program
    ''' reads.
    ''' </summary>
    Private Shared Function InFile(dir As String, name As String) As String
        Return Path.Combine(dir, "c:", "Teltano", "agrocad", "data", name)
    End Function

    ''' <summary>
    ''' Path under the upper-case C:\teltano folder, where txvar.txt and retorno.txt are looked for.
    ''' </summary>
    Private Shared Function OutFile(dir As String, name As String) As String
        Return Path.Combine(dir, "C:", "teltano", "agrocad", "data", name)
    End Function

    <Fact>
    Public Sub Workbook_BecomesLispList()
        Dim dir As String = Scratch()
        ' The first sheet mixes a numeric cell (3.5), a comma-decimal text cell ("2,25") and a row
        ' whose second cell is never set.
        Using package As New ExcelPackage(New FileInfo(InFile(dir, "txvar.xlsx")))
            Dim sheet = package.Workbook.Worksheets.Add("Taxas")
            sheet.Cells(1, 1).Value = "Nome"
            sheet.Cells(1, 2).Value = "Taxa"
            sheet.Cells(2, 1).Value = "Soja"
            sheet.Cells(2, 2).Value = 3.5
            sheet.Cells(3, 1).Value = "Milho"
            sheet.Cells(3, 2).Value = "2,25"
            sheet.Cells(4, 1).Value = "Trigo"
            ' A second sheet whose text must not show up: only the rows of the first sheet appear
            ' in the expected list.
            package.Workbook.Worksheets.Add("Outra").Cells(1, 1).Value = "ignored"
            package.Save()
        End Using

        Assert.Equal(0, Run("WindowsApplication1_014.exe", dir))

        ' One (list ...) per row, each value quoted and followed by a space, so 3.5 and "2,25"
        ' both come out with a point and the unset cell comes out as "".
        Dim expected As String = "(list " & vbLf &
            "  (list ""Nome"" ""Taxa"" )" & vbLf &
            "  (list ""Soja"" ""3.5"" )" & vbLf &
            "  (list ""Milho"" ""2.25"" )" & vbLf &
            "  (list ""Trigo"" """" )" & vbLf &
            ")"
        ' Line endings are normalised so the comparison holds whether the program writes CRLF or
        ' LF.
        Assert.Equal(expected, File.ReadAllText(OutFile(dir, "txvar.txt")).Replace(vbCrLf, vbLf))
        Assert.Equal("1", File.ReadAllText(OutFile(dir, "retorno.txt")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub CurlyBracesInACell_AreWrittenAsTyped()
        Dim dir As String = Scratch()
        Using package As New ExcelPackage(New FileInfo(InFile(dir, "txvar.xlsx")))
            Dim sheet = package.Workbook.Worksheets.Add("Taxas")
            ' A cell that looks like a format pattern must come out exactly as typed, braces and
            ' numbers included.
            sheet.Cells(1, 1).Value = "{0} {1}"
            sheet.Cells(1, 2).Value = "Soja"
            package.Save()
        End Using

        Assert.Equal(0, Run("WindowsApplication1_014.exe", dir))

        Assert.Equal("(list " & vbLf & "  (list ""{0} {1}"" ""Soja"" )" & vbLf & ")", File.ReadAllText(OutFile(dir, "txvar.txt")).Replace(vbCrLf, vbLf))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub EmptySheet_WritesNothing()
        Dim dir As String = Scratch()
        Using package As New ExcelPackage(New FileInfo(InFile(dir, "txvar.xlsx")))
            ' A sheet with no cells: the program still exits with 0 but writes neither txvar.txt
            ' nor retorno.txt.
            package.Workbook.Worksheets.Add("Vazia")
            package.Save()
        End Using

        Assert.Equal(0, Run("WindowsApplication1_014.exe", dir))

        Assert.False(File.Exists(OutFile(dir, "txvar.txt")))
        Assert.False(File.Exists(OutFile(dir, "retorno.txt")))
        Directory.Delete(dir, True)
    End Sub

End Class
