' Converts between an XML file of point, line and polygon coordinates and ESRI shapefiles, or
' exports an existing shapefile to a list-expression text file. On startup, the load handler picks
' one direction from the command line and then ends the application. Reading XML, lexmlshp tracks
' which container element was last opened and turns each text node into a feature of the matching
' set. Each set is saved when its container closes. Exporting, gravagml writes the attribute
' schema first and then one expression per feature, matching features to table rows by position.
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports DotSpatial.Topology.Index.Strtree
Imports System.Xml
Imports System.IO
Public Class Form1

    ''' <summary>
    ''' The last container element seen decides how every later text node is parsed, because
    ''' Qual_geometria is only replaced when another PONTOS, LINHAS or POLIGONOS element opens.
    ''' </summary>
    Public Sub lexmlshp()
        Dim Lendo As New XmlTextReader("c:\teltano\jalvavik\dados\trf-data.xml")
        Dim Qual_geometria = ""
        Dim pontos As New FeatureSet(FeatureType.Point)
        Dim linhas As New FeatureSet(FeatureType.Line)
        Dim polygons As New FeatureSet(FeatureType.Polygon)
        Dim lista As New List(Of Coordinate)
        Do While Lendo.Read
            Select Case Lendo.NodeType
                Case XmlNodeType.Element
                    If (Lendo.Name.ToUpper = "PONTOS") Or (Lendo.Name.ToUpper = "LINHAS") Or (Lendo.Name.ToUpper = "POLIGONOS") Then
                        Qual_geometria = Lendo.Name.ToUpper
                    End If
                Case XmlNodeType.Text
                    Select Case Qual_geometria.ToUpper
                        Case "POLIGONOS"
                            ' A fresh list per text node makes each node one polygon, instead of
                            ' adding to the previous feature's vertices.
                            lista = New List(Of Coordinate)
                            For i = 0 To (Lendo.Value.Split(CType(" ", Char())).Count - 1)
                                ' In Visual Basic, comparing a string with Nothing treats Nothing
                                ' as empty, so this skips the empty tokens that repeated or
                                ' trailing spaces produce.
                                If (Lendo.Value.Split(CType(" ", Char()))(i)) <> Nothing Then
                                    lista.Add(New Coordinate(Convert.ToDouble(Lendo.Value.Split(CType(" ", Char()))(i).Split(CType(",", Char()))(0).Replace(".", ",")), Convert.ToDouble(Lendo.Value.Split(CType(" ", Char()))(i).Split(CType(",", Char()))(1).Replace(".", ","))))
                                End If
                            Next
                            Dim pol As New Polygon(lista)

                            Dim rec = polygons.AddFeature(pol)
                        Case "LINHAS"
                            lista = New List(Of Coordinate)
                            For i = 0 To (Lendo.Value.Split(CType(" ", Char())).Count - 1)
                                If (Lendo.Value.Split(CType(" ", Char()))(i)) <> Nothing Then
                                    lista.Add(New Coordinate(Convert.ToDouble(Lendo.Value.Split(CType(" ", Char()))(i).Split(CType(",", Char()))(0).Replace(".", ",")), Convert.ToDouble(Lendo.Value.Split(CType(" ", Char()))(i).Split(CType(",", Char()))(1).Replace(".", ","))))
                                End If
                            Next
                            Dim classe = New LineString(lista)

                            Dim rec = linhas.AddFeature(classe)
                        Case "PONTOS"
                            ' A point node holds a single "x,y" pair, so it is split only on the
                            ' comma.
                            Dim pt = New Point(Convert.ToDouble(Lendo.Value.Split(CType(",", Char()))(0).Replace(".", ",")), Convert.ToDouble(Lendo.Value.Split(CType(",", Char()))(1).Replace(".", ",")))
                            Dim rec = pontos.AddFeature(pt)

                    End Select
                ' Each set is written, overwriting any existing file, when its container closes.
                ' Features are added during the loop and closed only after it.
                Case XmlNodeType.EndElement
                    Select Case Lendo.Name.ToUpper
                        Case "PONTOS"
                            pontos.SaveAs("c:\teltano\jalvavik\dados\agkpts.shp", True)
                        Case "LINHAS"
                            linhas.SaveAs("c:\teltano\jalvavik\dados\agklns.shp", True)
                        Case "POLIGONOS"
                            polygons.SaveAs("c:\teltano\jalvavik\dados\agkpls.shp", True)
                    End Select
            End Select
        Loop
        pontos.Close()
        linhas.Close()
        polygons.Close()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim arq As String
        ' With a shapefile path as the first argument, that file is exported. Otherwise the XML is
        ' converted. End then terminates the application, so the form is never shown.
        If My.Application.CommandLineArgs.Count > 0 Then
            arq = My.Application.CommandLineArgs(0)
            gravagml(arq)
        Else
            lexmlshp()
        End If
        End
    End Sub

    Public Sub gravagml(ByVal arq)
        Dim fs As IFeatureSet = DotSpatial.Data.FeatureSet.Open(arq)
        Dim tabela = fs.DataTable
        Dim contador, j As Integer
        Dim coords As String = ""
        Dim tipo As String = ""
        Dim atrib As String = ""
        Dim creditos = ""
        If fs.Features.Count > 0 Then
            tipo = fs.Features(0).GeometryType
        End If
        ' The column count and names come from the schema reached through the first row, so the
        ' table needs at least one row.
        contador = tabela.Rows(0).Table.Columns.Count
        For i = 0 To contador - 1
            atrib += "(list """ + tabela.Rows(0).Table.Columns(i).ColumnName + """ """ + tabela.Rows(0).Table.Columns(i).DataType.ToString + """)"
        Next
        atrib = "(cria_tab_shapefile  ""AGKAPDATA"" ""Dados de Campo"" (list " & atrib & "))"

        If tipo <> "" Then
            Dim Sw As StreamWriter
            ' The writer opens in append mode, so repeated runs add a new schema line and new
            ' features after the existing output.
            Sw = My.Computer.FileSystem.OpenTextFileWriter("c:\teltano\jalvavik\dados\trf-data.xyz", True)
            Sw.WriteLine(atrib)
            j = 0
            ' Row j is taken to belong to the j-th feature, so attribute rows must follow feature
            ' order.
            For Each feat As IFeature In fs.Features
                tipo = feat.GeometryType
                coords = ""
                For i = 0 To contador - 1
                    coords += "(list """ + tabela.Rows(j).Table.Columns(i).ColumnName + """ """ + tabela.Rows(j)(i).ToString + """)"
                Next
                coords = "(list " & coords & ")"
                j = j + 1
                Select Case tipo.ToUpper

                    Case "POINT"
                        ' A point writes only "(list X Y)", with no attribute list and no
                        ' comma-to-dot replacement.
                        Sw.Write("  (list " & feat.BasicGeometry.Coordinates(0).X & " " & feat.BasicGeometry.Coordinates(0).Y & ")")

                    Case "LINESTRING"
                        Sw.Write("(faz_poly_dt (list")
                        For i = 0 To feat.BasicGeometry.Coordinates.Count - 1
                            creditos = "(list " & feat.BasicGeometry.Coordinates(i).X & " " & feat.BasicGeometry.Coordinates(i).Y & ")"
                            ' Commas from the current culture's decimal separator become dots. For
                            ' example, "(list 1,5 2)" is written as "(list 1.5 2)".
                            Sw.Write(creditos.Replace(",", "."))
                        Next
                        ' The vertex list is closed, followed by the literal "0" and 0 arguments
                        ' and the feature's attribute list.
                        Sw.Write(") ""0"" 0 " & coords & ")")

                    Case "POLYGON"
                        Sw.Write("(faz_poly_dt (list")
                        For i = 0 To feat.BasicGeometry.Coordinates.Count - 1
                            creditos = "(list " & feat.BasicGeometry.Coordinates(i).X & " " & feat.BasicGeometry.Coordinates(i).Y & ")"
                            Sw.Write(creditos.Replace(",", "."))
                        Next
                        Sw.Write(") ""0"" 0 " & coords & ")")

                End Select

            Next
            ' The writer is only opened and closed when the first feature has a geometry type, so
            ' an empty shapefile produces no output.
            Sw.Close()
        End If

    End Sub

End Class
