' Builds strip outlines of a set width along chains of points, either from selected point entities
' or from positions sampled along selected lightweight polylines, and reads or copies Map object
' data on entities. The k9611 command links selected points in selection order and draws one
' closed four-corner outline for each pair of consecutive points no farther apart than a
' user-given maximum. It then writes the handle of each source point and of its new outline to a
' text file. Its width comes from the prompt or, when that is zero, from a numeric object data
' field of each point read by LeOD2dbl. The k9611b command samples each polyline at even spacing
' and draws the same kind of outline between consecutive samples. Within a chain each outline
' reuses the previous outline's far corners as its near corners, so neighbouring outlines share an
' edge; CopiaOD copies the first object data record of one entity onto another.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports adWin = Autodesk.AutoCAD.ApplicationServices
Imports System.Text
Imports System.IO
Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.Constants
Imports System.Runtime.InteropServices.Marshal

Imports Autodesk.Gis.Map.ObjectData

Partial Public Class Comandos
    Partial Public NotInheritable Class MyApplication
        Implements IExtensionApplication

        ''' <summary>
        ''' Runs in two transactions: the first draws the outlines and collects point/outline id
        ''' pairs in ids, and the second writes those pairs to disk. This keeps the file writing
        ''' apart from the drawing work.
        ''' </summary>
        <CommandMethod("k9611")> _
        Public Sub PCV()

            Dim db As Database = _
             Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

            Dim ed As Editor = _
             Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

            ' DXF group code 0 is the entity type, so the selection filter only admits POINT
            ' entities.
            Dim td() As TypedValue = New TypedValue(0) _
                {New TypedValue(0, "POINT")}

            ' Filled two entries at a time, as the source point id followed by the outline id. The
            ' second transaction relies on this pairing when it steps by 2.
            Dim ids As List(Of ObjectId) = _
                 New List(Of ObjectId)()

            ' Declared outside the loops so they survive between iterations. pto2/pto3 hold the
            ' far-end corners of the last outline, and the next connected outline uses them as its
            ' near-end corners.
            Dim pto2 As Point2d
            Dim pto3 As Point2d
            Dim pto5 As Point2d
            Dim pto6 As Point2d


            Using tr As Transaction = _
             db.TransactionManager.StartTransaction()

                'Acquire attribute definition matrix for active project
                Dim odTables As Autodesk.Gis.Map.ObjectData.Tables = _
                  Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables

                Try


                    Dim selFil As SelectionFilter = New SelectionFilter(td)
                    ' The selection is requested before the width, distance and index prompts, but
                    ' its status is only tested after all three have been answered.
                    Dim prPtRes As PromptSelectionResult = ed.GetSelection(selFil)

                    Dim prLaySelOptions As _
                      PromptDistanceOptions = New PromptDistanceOptions( _
                        vbLf & "Largura das coverages: " _
                     )


                    Dim prlarresult As PromptDoubleResult = _
        ed.GetDistance(prLaySelOptions)

                    ' A width of zero switches to per-point widths, which are read from the object
                    ' data field at position index on each point.
                    Dim largura As Double = prlarresult.Value
                    Dim PCVAtr As Double = 0
                    Dim maxdist As Double


                    Dim prmaxdOptions As _
                      PromptDistanceOptions = New PromptDistanceOptions( _
                        vbLf & "Distância Máxima entre Pontos: " _
                     )


                    Dim prmaxdesult As PromptDoubleResult = _
        ed.GetDistance(prmaxdOptions)

                    ' Consecutive points farther apart than this are treated as a break in the
                    ' chain, and no outline is drawn between them.
                    maxdist = prmaxdesult.Value

                    Dim prindexOptions As _
                   PromptIntegerOptions = New PromptIntegerOptions( _
                     vbLf & "Index: " _
                  )

                    Dim prindeResult As PromptIntegerResult = _
      ed.GetInteger(prindexOptions)

                    ' Zero-based field position in the point's first object data record. It is
                    ' only used when the width is zero.
                    Dim index As Integer = prindeResult.Value


                    If prPtRes.Status = PromptStatus.OK Then
                        Dim SSet As SelectionSet = prPtRes.Value
                        Dim ptant As New DBPoint
                        Dim ptatu As New DBPoint
                        ' True at the start of a chain. While set, the next outline computes its
                        ' own near corners from the previous point instead of reusing pto2/pto3.
                        Dim Vert1Z1 As Boolean = True
                        For i As Integer = 0 To SSet.Count - 1
                            ' Evaluated for every point, so with a zero width each outline takes
                            ' its width from the object data of the later point of the pair.
                            If largura = 0 Then
                                PCVAtr = Me.LeOD2dbl(odTables, SSet(i).ObjectId, index)
                            Else
                                PCVAtr = largura
                            End If


                            Dim listpt As New List(Of Point3d)
                            Dim difdist As Double
                            Dim ang As Double
                            ' The filter ensures each selected object is a point, which lets the
                            ' returned object be held as a DBPoint.
                            ptatu = tr.GetObject(SSet(i).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                            If i > 0 Then

                                ' Plain 2D distance; Z is ignored. For a previous point at (0,0)
                                ' and a current one at (3,4), difdist is 5 and ang = Atan2(4,3) ≈
                                ' 0.927 rad, the direction of the segment.
                                difdist = System.Math.Sqrt(System.Math.Pow(System.Math.Abs(ptatu.Position.X - ptant.Position.X), 2) + _
                                 System.Math.Pow(System.Math.Abs(ptatu.Position.Y - ptant.Position.Y), 2))
                                ang = System.Math.Atan2(ptatu.Position.Y - ptant.Position.Y, ptatu.Position.X - ptant.Position.X)

                                ' Zero-length pairs are skipped because two coincident points give
                                ' no usable direction. Pairs beyond maxdist are skipped and start
                                ' a new chain.
                                If difdist <= maxdist And difdist > 0 Then
                                    'calcula os pontos dessa extremidade

                                    If i = 1 Or Vert1Z1 Then
                                        ' Near-end corners, computed from the previous point with
                                        ' the segment angle turned a quarter turn each way and
                                        ' half the width as the distance.
                                        pto5 = DRENAGEM.PolarPoints( _
                                    New Autodesk.AutoCAD.Geometry.Point2d(ptant.Position.X, ptant.Position.Y), _
                                        ang + Math.PI / 2, PCVAtr / 2)

                                        pto6 = DRENAGEM.PolarPoints(New Autodesk.AutoCAD.Geometry.Point2d(ptant.Position.X, ptant.Position.Y), _
                                                            ang - Math.PI / 2, PCVAtr / 2)

                                        ' From here on, connected outlines reuse the previous far
                                        ' corners until a gap resets the flag.
                                        Vert1Z1 = False
                                    Else
                                        ' Sharing corners keeps adjacent outlines edge to edge.
                                        ' After a bend, that shared edge stays perpendicular to
                                        ' the earlier segment, not the current one.
                                        pto5 = pto2
                                        pto6 = pto3
                                    End If

                                    ' Far-end corners at the current point, computed the same way
                                    ' as the near corners. They are kept in pto2/pto3 for the next
                                    ' connected outline.
                                    pto2 = DRENAGEM.PolarPoints( _
                                  New Autodesk.AutoCAD.Geometry.Point2d(ptatu.Position.X, ptatu.Position.Y), _
                                  ang + Math.PI / 2, PCVAtr / 2)

                                    pto3 = DRENAGEM.PolarPoints(New Autodesk.AutoCAD.Geometry.Point2d(ptatu.Position.X, ptatu.Position.Y), _
                                                            ang - Math.PI / 2, PCVAtr / 2)

                                    ' The vertex order near+, far+, far−, near−, and back to near+
                                    ' walks around the rectangle without crossing itself. The
                                    ' repeated first vertex closes the ring.
                                    listpt.Add(New Point3d(pto5.X, pto5.Y, 0))
                                    listpt.Add(New Point3d(pto2.X, pto2.Y, 0))
                                    listpt.Add(New Point3d(pto3.X, pto3.Y, 0))
                                    listpt.Add(New Point3d(pto6.X, pto6.Y, 0))
                                    listpt.Add(New Point3d(pto5.X, pto5.Y, 0))

                                    faz_poly_fechada(listpt, "0")

                                    ' EntLast is read right after faz_poly_fechada, so the pair
                                    ' links this point with the newest entity in the drawing.
                                    ids.Add(SSet(i).ObjectId)
                                    ids.Add(Autodesk.AutoCAD.Internal.Utils.EntLast)

                                Else
                                    ' A break in the chain makes the next valid pair compute fresh
                                    ' near corners instead of reusing corners across the gap.
                                    Vert1Z1 = True
                                End If
                            End If
                            ' Updated even when no outline was drawn, so the distance is always
                            ' measured between neighbours in selection order.
                            ptant = ptatu
                        Next

                    End If
                    ' Only Autodesk runtime exceptions are caught here. Any other exception leaves
                    ' the Using block, and disposing an uncommitted transaction rolls it back.
                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ed.WriteMessage(ex.ToString())
                    tr.Abort()

                End Try

            End Using

            Using tr As Transaction = _
             db.TransactionManager.StartTransaction()

                Try

                    'Acquire attribute definition matrix for active project
                    Dim odTables As Autodesk.Gis.Map.ObjectData.Tables = _
                      Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables

                    ' The second argument False overwrites the file on each run, and
                    ' Encoding.Default writes in the system's ANSI code page.
                    Dim arq As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("c:\teltano\agrocad\data\handles.txt", False, System.Text.Encoding.Default)
                    ' The header line holds the number of pairs. ids always grows by two, so the
                    ' division is exact, e.g. 6 ids gives 3.
                    arq.WriteLine(Math.Truncate(ids.Count / 2).ToString)

                    For i As Integer = 0 To ids.Count - 1 Step 2
                        ' The even index is the point and the next one is its outline. Pairs with
                        ' a null id are left out of the body, but they still count in the header.
                        If Not ids(i).IsNull And Not ids(i + 1).IsNull Then
                            arq.WriteLine(ids(i).Handle.ToString + ";" + ids(i + 1).Handle.ToString)
                        End If
                    Next

                    arq.Close()


                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ed.WriteMessage(ex.ToString())
                    tr.Abort()

                End Try

            End Using

        End Sub


        ''' <summary>
        ''' Returns the field at position atr from the first object data record attached to id1 as a
        ''' Double. It returns 0 when there is no record, when the field is neither Integer nor
        ''' Real, or when a runtime exception occurs.
        ''' </summary>
        Public Function LeOD2dbl(ByVal tables As Autodesk.Gis.Map.ObjectData.Tables, _
                                          ByVal id1 As ObjectId, _
                                          ByVal atr As Integer _
                                         ) As Double
            Dim db As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
            Dim vl As Double = 0
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Try


                    ' Asks the tables for every object data record attached to id1, opened for
                    ' reading.
                    Dim records As Autodesk.Gis.Map.ObjectData.Records = tables.GetObjectRecords(Convert.ToUInt32(0), id1, Autodesk.Gis.Map.Constants.OpenMode.OpenForRead, False)

                    Dim i As Integer = 0
                    Try
                        If records.Count > 0 Then
                            ' Only the first attached record is read, even when the entity carries
                            ' records from several tables.
                            Dim record As Autodesk.Gis.Map.ObjectData.Record = records(i)

                            Dim table As Autodesk.Gis.Map.ObjectData.Table = tables(record.TableName)

                            Dim fieldDefs As Autodesk.Gis.Map.ObjectData.FieldDefinitions = table.FieldDefinitions

                            Dim newRecord As Autodesk.Gis.Map.ObjectData.Record = Autodesk.Gis.Map.ObjectData.Record.Create()

                            table.InitRecord(newRecord)

                            Dim fieldName As String = fieldDefs(atr).Name

                            Dim mapvalue As Autodesk.Gis.Map.Utilities.MapValue = record(atr)
                            ' Integer fields are widened to Double, and Real fields are taken as
                            ' they are. Any other type, such as text or point, leaves vl at 0.
                            Select Case mapvalue.Type
                                Case Autodesk.Gis.Map.Constants.DataType.Integer
                                    vl = mapvalue.Int32Value
                                Case Autodesk.Gis.Map.Constants.DataType.Real

                                    vl = mapvalue.DoubleValue
                                Case Else
                            End Select

                        End If

                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' On failure the user gets a message box and the transaction is aborted
                        ' before returning. The Finally block still disposes the records.
                        MsgBox(ex.ToString)

                        tr.Abort()
                        Return vl

                    Finally
                        ' Records are released on every path, including the early Return in the
                        ' Catch block.
                        records.Dispose()
                    End Try

                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox(ex.ToString)

                    tr.Abort()

                End Try

            End Using
            Return vl

        End Function

        ''' <summary>
        ''' Does the same outline building as k9611, but on positions sampled along each selected
        ''' lightweight polyline. It uses one fixed width and has no maximum-gap check.
        ''' </summary>
        <CommandMethod("k9611b")> _
        Public Sub PCV2()

            Dim db As Database = _
           Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

            Dim ed As Editor = _
             Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor


            Dim pto2 As Point2d
            Dim pto3 As Point2d
            Dim pto5 As Point2d
            Dim pto6 As Point2d


            Using tr As Transaction = _
             db.TransactionManager.StartTransaction()

                Try


                    ' LWPOLYLINE is the DXF name for lightweight polylines. Their runtime class is
                    ' checked again below as AcDbPolyline.
                    Dim td() As TypedValue = New TypedValue(0) _
                    {New TypedValue(0, "LWPOLYLINE")}


                    Dim selFil As SelectionFilter = New SelectionFilter(td)
                    Dim prPtRes As PromptSelectionResult = ed.GetSelection(selFil)

                    Dim prLaySelOptions As _
                      PromptDistanceOptions = New PromptDistanceOptions( _
                        vbLf & "Largura das coverages: " _
                     )


                    Dim prlarresult As PromptDoubleResult = _
        ed.GetDistance(prLaySelOptions)

                    Dim largura As Double = prlarresult.Value

                    Dim propOptions As _
                   PromptDistanceOptions = New PromptDistanceOptions( _
                     vbLf & "Distância entre Pontos: " _
                  )


                    Dim propresult As PromptDoubleResult = _
        ed.GetDistance(propOptions)

                    ' This is the target spacing. The actual spacing is adjusted so the polyline
                    ' splits into equal parts.
                    Dim dist As Double = propresult.Value


                    If prPtRes.Status = PromptStatus.OK Then
                        Dim SSet As SelectionSet = prPtRes.Value
                        Dim objIds As New ObjectIdCollection(SSet.GetObjectIds)

                        For Each item As ObjectId In objIds
                            ' A second type check before opening, so only Polyline objects reach
                            ' the sampling code.
                            If item.ObjectClass.Name.Equals("AcDbPolyline") Then
                                Dim poly As Polyline = TryCast(tr.GetObject(item, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Polyline)
                                If poly IsNot Nothing Then
                                    Dim pos As Double = 0
                                    Dim lispoint As New List(Of Point3d)

                                    ' The spacing is rounded so a whole number of equal steps
                                    ' fits. For example, with length 100 and dist 30,
                                    ' Truncate(3.33) = 3, so pdis = 33.33 and the samples fall at
                                    ' 0, 33.33, 66.67 and 100.
                                    Dim pdis As Double = poly.Length / Math.Truncate(poly.Length / dist)
                                    ' When dist exceeds the length, the truncation gives 0 and
                                    ' pdis would be infinite. When dist is zero or negative, the
                                    ' division is also unusable. Both cases fall back to half the
                                    ' length, which gives samples at the start, the middle and the
                                    ' end.
                                    If dist <= 0 Or dist > poly.Length Then pdis = poly.Length / 2

                                    ' The 0.1 margin lets a last step that lands just past the end
                                    ' because of rounding still be sampled, clamped to the end by
                                    ' Math.Min. The Exit While stops after the end point is added.
                                    While pos <= poly.Length + 0.1
                                        lispoint.Add(poly.GetPointAtDist(Math.Min(pos, poly.Length)))
                                        If pos >= poly.Length Then Exit While
                                        pos += pdis
                                    End While
                                    Dim pto As New Point3d
                                    Dim ptant As New Point3d
                                    Dim Vert1Z1 As Boolean = True
                                    For i As Integer = 0 To lispoint.Count - 1
                                        Dim listpt As New List(Of Point3d)
                                        Dim difdist As Double
                                        Dim ang As Double

                                        pto = lispoint(i)
                                        If i > 0 Then
                                            difdist = System.Math.Sqrt(System.Math.Pow(System.Math.Abs(pto.X - ptant.X), 2) + _
                                              System.Math.Pow(System.Math.Abs(pto.Y - ptant.Y), 2))
                                            ang = System.Math.Atan2(pto.Y - ptant.Y, pto.X - ptant.X)

                                            ' Vert1Z1 is never reset inside this loop, so only the
                                            ' first segment of each polyline computes its own near
                                            ' corners. Every later outline reuses the previous far
                                            ' corners.
                                            If i = 1 Or Vert1Z1 Then
                                                'calcula os pontos dessa extremidade

                                                pto5 = DRENAGEM.PolarPoints( _
                                            New Autodesk.AutoCAD.Geometry.Point2d(ptant.X, ptant.Y), _
                                                ang + Math.PI / 2, largura / 2)

                                                pto6 = DRENAGEM.PolarPoints(New Autodesk.AutoCAD.Geometry.Point2d(ptant.X, ptant.Y), _
                                                                    ang - Math.PI / 2, largura / 2)

                                                Vert1Z1 = False
                                            Else
                                                pto5 = pto2
                                                pto6 = pto3
                                            End If

                                            pto2 = DRENAGEM.PolarPoints( _
                                          New Autodesk.AutoCAD.Geometry.Point2d(pto.X, pto.Y), _
                                          ang + Math.PI / 2, largura / 2)

                                            pto3 = DRENAGEM.PolarPoints(New Autodesk.AutoCAD.Geometry.Point2d(pto.X, pto.Y), _
                                                                    ang - Math.PI / 2, largura / 2)

                                            listpt.Add(New Point3d(pto5.X, pto5.Y, 0))
                                            listpt.Add(New Point3d(pto2.X, pto2.Y, 0))
                                            listpt.Add(New Point3d(pto3.X, pto3.Y, 0))
                                            listpt.Add(New Point3d(pto6.X, pto6.Y, 0))
                                            listpt.Add(New Point3d(pto5.X, pto5.Y, 0))

                                            ' Unlike k9611, this uses faz_poly and does not record
                                            ' the new entities or write any handle file.
                                            faz_poly(listpt, "0")
                                        End If

                                        ptant = pto

                                    Next

                                End If

                            End If
                        Next

                    End If

                    ' Both polylines and outlines are handled inside this single transaction, so
                    ' an Autodesk runtime exception aborts the whole run.
                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ed.WriteMessage(ex.ToString())
                    tr.Abort()

                End Try

            End Using

        End Sub


        ''' <summary>
        ''' Reads the first object data record attached to id1 and adds a matching record, in the
        ''' same table, to id2. Values are copied field by field according to their type.
        ''' </summary>
        Public Sub CopiaOD(ByVal tables As Autodesk.Gis.Map.ObjectData.Tables, _
                                        ByVal id1 As ObjectId, _
                                        ByVal id2 As ObjectId _
                                       )


            Using tr As Transaction = _
         Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
                Try


                    Dim records As Autodesk.Gis.Map.ObjectData.Records = tables.GetObjectRecords(Convert.ToUInt32(0), id1, Autodesk.Gis.Map.Constants.OpenMode.OpenForRead, False)

                    Dim i As Integer = 0
                    Try
                        If records.Count > 0 Then

                            Dim record As Autodesk.Gis.Map.ObjectData.Record = records(i)

                            Dim table As Autodesk.Gis.Map.ObjectData.Table = tables(record.TableName)

                            Dim fieldDefs As Autodesk.Gis.Map.ObjectData.FieldDefinitions = table.FieldDefinitions

                            Dim intValue As Integer = 0
                            Dim dblValue As Double = 0
                            Dim strValue As String = Nothing

                            Dim newRecord As Autodesk.Gis.Map.ObjectData.Record = Autodesk.Gis.Map.ObjectData.Record.Create()

                            table.InitRecord(newRecord)

                            ' Field values are copied by index, which assumes the source record
                            ' and the new record share the table's field layout.
                            For j As Integer = 0 To record.Count - 1
                                'Loop over the record and populate the newrecord
                                Dim fieldName As String = fieldDefs(j).Name


                                Dim mapvalue As Autodesk.Gis.Map.Utilities.MapValue = record(j)
                                Select Case mapvalue.Type
                                    Case Autodesk.Gis.Map.Constants.DataType.Integer
                                        intValue = mapvalue.Int32Value
                                        ' Points mapvalue at the matching field of the new record,
                                        ' and Assign then writes the saved value into that field.
                                        mapvalue = newRecord(j)
                                        mapvalue.Assign(intValue)
                                    Case Autodesk.Gis.Map.Constants.DataType.Real
                                        dblValue = mapvalue.DoubleValue
                                        mapvalue = newRecord(j)
                                        mapvalue.Assign(dblValue)
                                    Case Autodesk.Gis.Map.Constants.DataType.Character
                                        strValue = mapvalue.StrValue
                                        mapvalue = newRecord(j)
                                        mapvalue.Assign(strValue)
                                    Case Autodesk.Gis.Map.Constants.DataType.Point
                                        Dim pt As Point3d = mapvalue.Point
                                        mapvalue = newRecord(j)
                                        mapvalue.Assign(pt)
                                    Case Else
                                        ' Fields of other types are reported on the command line
                                        ' and keep the value InitRecord gave them.
                                        AcadEditor.WriteMessage(vbCrLf + "Tipo de dado inválido" + vbCrLf)
                                End Select

                            Next
                            ' A record from InitRecord already holds every field of the table, so
                            ' this adds the copy whenever the table defines at least one field.
                            If newRecord.Count > 0 Then
                                table.AddRecord(newRecord, id2)
                            End If

                        End If

                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' On a runtime error the user sees a message box, the transaction is
                        ' aborted and the method returns. Finally still disposes the source
                        ' records.
                        MsgBox(ex.ToString)
                        tr.Abort()
                        Return

                    Finally
                        records.Dispose()
                    End Try

                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox(ex.ToString)
                    tr.Abort()
                End Try

            End Using


        End Sub
    End Class

End Class
