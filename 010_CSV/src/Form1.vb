' Reads a settings file whose first three lines give the X, Y and Z column indexes and whose
' fourth line names a comma-separated data file, then builds a point FeatureSet with one feature
' per parsable row and the header's columns as string attributes. It saves the result as a
' shapefile and ends the program. Rows that fail to parse are skipped, and any other error shows a
' message box.
Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports System.Data
Imports System.Text.RegularExpressions
Imports DotSpatial

Public Class Form1
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim linha() As String = System.IO.File.ReadAllLines("c:\teltano\jalvavik\dados\impar.txt")

        Dim XPos, YPos, ZPos As Integer


        Try

            XPos = linha(0)
            YPos = linha(1)
            ZPos = linha(2)

            Dim arquivo() As String = File.ReadAllLines(linha(3))


            Dim Fea As New DotSpatial.Data.Feature
            Dim fs As New FeatureSet(FeatureType.Point)

            Dim i, j As Integer
            Dim ci As Coordinate

            Dim Cabec() As String
            Dim Atributo As String
            Dim AtributoEdit As String

            i = 0
            Dim NumAtributos = 0
            Dim Colunas As New System.Collections.Generic.List(Of Integer)

            '' Cria os atributos no feature set
            For Each Atributo In arquivo(0).Split(","c)

                AtributoEdit = Regex.Replace(Atributo, "[^A-Za-z0-9]", "")
                If AtributoEdit.Replace(" ", "").Length > 0 Then

                    If AtributoEdit.Length > 8 Then AtributoEdit = AtributoEdit.Substring(0, 8) & i

                    fs.DataTable.Columns.Add(New DataColumn(AtributoEdit & i, GetType(String)))
                    NumAtributos += 1
                    ' Colunas maps each attribute position j to its source column index.
                    Colunas.Add(i)

                End If
                i += 1

            Next

            i = 0

            For Each Ponto As String In arquivo
                Cabec = Ponto.Split(","c)

                Try
                    ' Swapping "." for "," lets CDbl parse under a comma-decimal culture. A row
                    ' whose X, Y or Z is not numeric, such as a text header, throws here and is
                    ' skipped.
                    ci = New Coordinate(CDbl(Cabec(XPos).Replace(".", ",")), CDbl(Cabec(YPos).Replace(".", ",")), CDbl(Cabec(ZPos).Replace(".", ",")))
                    fs.Features.Add(ci)

                    For j = 0 To NumAtributos - 1
                        ' i counts only added features, so it matches the new feature's row. Short
                        ' rows leave their trailing attributes unset.
                        If Colunas(j) < Cabec.Length Then fs.Features.Item(i).DataRow.Item(j) = Cabec(Colunas(j))
                    Next

                    i += 1

                Catch ex As Exception
                End Try
            Next

            ''' Save to a shape file
            fs.SaveAs("c:\teltano\jalvavik\dados\transferpts.shp", True)

            End

        Catch ex As Exception
            MsgBox(ex.Message.ToString)
        End Try

    End Sub

End Class
