''' <summary>
''' Converts the first worksheet of an Excel workbook into a text file of nested Lisp-style lists,
''' then writes a one-character status file. The sheet's used range is read into a 2D array, and
''' each row becomes an inner list of quoted cell strings inside one outer list. The status file
''' receives "1" when the output file exists after opening and "0" otherwise.
''' </summary>
Module Module1

    Sub Main()
        Dim encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        Dim varxls As New Microsoft.Office.Interop.Excel.Application
        Dim wbvar As Microsoft.Office.Interop.Excel.Workbook = varxls.Workbooks.Open("c:\Teltano\agrocad\data\txvar.xlsx")
        Dim intshv As Integer = 1
        Dim varWsheetv As Microsoft.Office.Interop.Excel.Worksheet = wbvar.Sheets(intshv)
        ' Excel returns this array 1-based in both dimensions, which is why the loops below run
        ' from 1 to the upper bounds.
        Dim mydatav As Object(,) = varWsheetv.UsedRange.Value(Microsoft.Office.Interop.Excel.XlRangeValueDataType.xlRangeValueDefault)

        If Not (mydatav Is Nothing) Then
            Dim row_Maxv As Integer = mydatav.GetUpperBound(0)
            Dim col_Maxv As Integer = mydatav.GetUpperBound(1)

            Dim strFilev As String = "C:\teltano\agrocad\data\txvar.txt"
            Dim FileWriterv As New System.IO.StreamWriter(strFilev)

            ' Mono (MONO_IOMAP) maps the backslashes when the file is opened but not in File.Exists, so the path is
            ' checked with the system's separator; on Windows it is the same path.
            If (System.IO.File.Exists(strFilev.Replace("\", System.IO.Path.DirectorySeparatorChar))) Then

                FileWriterv.Write("(list ", System.Text.Encoding.Default)
                FileWriterv.WriteLine()

                ' Each row is written as "  (list " followed by its cells, then a closing ")" on
                ' the same line.
                For Rowv As Integer = 1 To row_Maxv
                    FileWriterv.Write("  (list ", System.Text.Encoding.Default)
                    For Colv As Integer = 1 To col_Maxv
                        Dim strValuev As String = mydatav(Rowv, Colv)
                        ' Every decimal comma becomes a dot, so a cell holding 1,5 is written as
                        ' "1.5". An empty cell gives "".
                        FileWriterv.Write(Replace("""" & strValuev & """", ",", "."))
                        FileWriterv.Write(" ", System.Text.Encoding.Default)
                    Next Colv
                    FileWriterv.Write(")", System.Text.Encoding.Default)
                    FileWriterv.WriteLine()
                Next Rowv

                FileWriterv.Write(")", System.Text.Encoding.Default)
                FileWriterv.Close()

                ' A status of "1" is written only after the list file has been closed.
                Dim strFilerr As String = "C:\teltano\agrocad\data\retorno.txt"
                Dim FileWriterrv As New System.IO.StreamWriter(strFilerr)

                FileWriterrv.Write("1")
                FileWriterrv.Close()

            Else
                Dim strFilerr As String = "C:\teltano\agrocad\data\retorno.txt"
                Dim FileWriterrv As New System.IO.StreamWriter(strFilerr)

                FileWriterrv.Write("0")
                FileWriterrv.Close()

            End If

        End If
        ' The workbook is closed, and End then stops the program.
        wbvar.Close()

        End
    End Sub

End Module
