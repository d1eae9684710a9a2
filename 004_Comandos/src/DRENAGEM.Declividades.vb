' Two AutoCAD Civil 3D commands measure slope along selected lightweight polylines against the
' first TIN surface of the drawing, and a helper places a point entity. Both commands walk each
' polyline vertex by vertex and split each span into equal steps. For each step they take the
' surface elevation at the new point and compute percent slope against the previous sample. SLCDEC
' collects consecutive steps steeper than a prompted limit and draws each run as a polyline, red
' when the run is longer than a prompted length and green otherwise. CLSL colours every step by
' slope bands read from a ranges file, sums the step lengths per band into a text file and then
' queues a legend routine.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors

Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil
Imports System.IO
Imports System.Windows
Imports AGK_Translation_Loader

Imports BrameZo

Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' SLCDEC command: flags steep stretches of each selected polyline. Sampling uses a fixed step
    ''' of about one drawing unit. The prompted distance is only the run length beyond which a run
    ''' is coloured red.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("SLCDEC")> _
    Public Shared Sub slcsubf()

        Dim dwg As CivilDocument
        dwg = CivilApplication.ActiveDocument

        Dim dwgnew = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Ed As Editor = dwgnew.Editor

        Dim pts As New Point3dCollection

        Dim db As Database = dwgnew.Database


        ' Only the first surface in this list is ever sampled. With no surfaces the command shows
        ' a message and aborts the transaction.
        Dim surfaceIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds

        Using tr As Transaction = db.TransactionManager.StartTransaction()

            If surfaceIds.Count > 0 Then

                Try
                    Dim surfaceId As ObjectId = surfaceIds(0)
                    ' The surface is opened through the top transaction started just above. It is
                    ' only queried here, through FindElevationAtXY.
                    Dim g As TinSurface = surfaceId.GetObject(OpenMode.ForWrite)

                    Dim selOptions As New PromptSelectionOptions
                    Dim selRes As PromptSelectionResult

                    selRes = Ed.GetSelection(selOptions)
                    If selRes.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If

                    ' Slope limit in percent, default 2. Negative values are accepted, and because
                    ' decA is an absolute value any negative limit makes every step count as
                    ' steep.
                    Dim dec As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions(I18n.TXT("@cmd_string56"))
                    dec.AllowZero = False
                    dec.AllowNegative = True
                    dec.AllowZero = False
                    dec.DefaultValue = 2
                    Dim prDec As PromptDoubleResult = Ed.GetDouble(dec)
                    If prDec.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If

                    ' Minimum length of a steep run, default 10. It does not control sampling, so
                    ' CLSL's use of the same prompt differs from this one.
                    Dim segmento As New PromptDistanceOptions(vbCrLf + I18n.TXT("@cmd_string79"))
                    segmento.AllowNegative = False
                    segmento.AllowZero = False
                    segmento.DefaultValue = 10
                    Dim prSegm As PromptDistanceResult = Ed.GetDistance(segmento)
                    If prSegm.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If

                    Dim dist As Double = prSegm.Value
                    ' Fixed sampling step for SLCDEC. Spans of one unit or less are taken as a
                    ' single step.
                    Dim segmentoAtual As Double = 1


                    Dim objectIds As New ObjectIdCollection(selRes.Value.GetObjectIds())
                    For Each objId As ObjectId In objectIds
                        ' Only lightweight polylines (class AcDbPolyline) are processed. Other
                        ' selected entities are skipped silently.
                        If objId.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim pl As Polyline = TryCast(tr.GetObject(objId, OpenMode.ForWrite), Polyline)
                            If pl IsNot Nothing Then

                                Dim numVertices As Integer = pl.NumberOfVertices
                                Dim vertice As Integer = 0
                                ' elevAtual doubles as a "have previous sample" flag. While it is
                                ' 0, the next vertex is only sampled and no slope is measured.
                                Dim elevAtual As Double = 0

                                Dim decA As Double

                                Dim segAtual As Double

                                Dim ptualFnd As New Point3d
                                Dim comprimento As Double

                                ' Ordered points of the current steep run. Each point is tested
                                ' with Contains before it is added, so the shared endpoint of two
                                ' steep steps is not stored twice.
                                Dim interJanela As New List(Of Point2d)

                                ' Plan length of the current steep run, reset whenever the run is
                                ' drawn or discarded.
                                Dim distanciaTotal As Double = 0


                                While vertice < numVertices
                                    Dim vert0 As Point2d = pl.GetPoint2dAt(vertice)
                                    ' The angle of the vector from the vertex back to the previous
                                    ' sample. The code later subtracts π from it to get the
                                    ' heading from the previous sample toward the vertex.
                                    Dim ang As Double = vert0.GetVectorTo(New Point2d(ptualFnd.X, ptualFnd.Y)).Angle

                                    ' The first vertex skips this block, since elevAtual starts at
                                    ' 0. Any point whose surface elevation is exactly 0, or whose
                                    ' lookup failed and fell back to 0, also skips the next span.
                                    If elevAtual <> 0 Then
                                        ' Plan (XY) distance only. Elevation plays no part in the
                                        ' step lengths.
                                        comprimento = Math.Sqrt((vert0.X - ptualFnd.X) ^ 2 + (vert0.Y - ptualFnd.Y) ^ 2)

                                        Dim seg As Double = 1
                                        Dim comp As Double = comprimento
                                        If comprimento > segmentoAtual Then
                                            ' Step count is the truncated quotient, and the step
                                            ' is then stretched to fit. For example, a span of 7.5
                                            ' gives seg = 7 and comp ≈ 1.071, so the last step
                                            ' lands on the vertex.
                                            seg = Math.Truncate(comprimento / segmentoAtual)
                                            comp = comprimento / seg
                                        End If

                                        vert0 = PolarPoints(New Point2d(ptualFnd.X, ptualFnd.Y), CDbl(ang - Math.PI), comp)
                                        For si = 0 To seg - 1
                                            ' Each step starts from ptualFnd, which is moved to
                                            ' the new sample at the end of the iteration. The
                                            ' points therefore march along the span: the previous
                                            ' sample, the reversed angle and the step length go to
                                            ' PolarPoints.
                                            vert0 = PolarPoints(New Point2d(ptualFnd.X, ptualFnd.Y), CDbl(ang - Math.PI), comp)

                                            Try
                                                ' Points outside the surface throw. They are scored
                                                ' with elevation 0, which can yield a large false
                                                ' slope at the surface edge.
                                                segAtual = g.FindElevationAtXY(vert0.X, vert0.Y)
                                            Catch ex As Exception
                                                segAtual = 0
                                            End Try

                                            ' Percent slope over the plan step. For example, 0.3
                                            ' of rise over comp 1.071 gives about 28%.
                                            decA = (Math.Abs(segAtual - elevAtual) / comp) * 100

                                            ' A steep step extends the run with its start and end
                                            ' points and adds its length to distanciaTotal.
                                            If decA > prDec.Value Then
                                                If interJanela.Contains(New Point2d(ptualFnd.X, ptualFnd.Y)) = False Then
                                                    interJanela.Add(New Point2d(ptualFnd.X, ptualFnd.Y))
                                                End If

                                                If interJanela.Contains(vert0) = False Then
                                                    interJanela.Add(vert0)
                                                End If
                                                distanciaTotal = distanciaTotal + comp

                                            Else

                                                ' A flat step closes the run. A run needs at least
                                                ' two points, meaning one steep step, to be drawn.
                                                ' Shorter runs are just cleared.
                                                If interJanela.Count > 1 Then
                                                    Dim codCor As Integer = 3
                                                    ' ACI 1 (red) when the run is longer than the
                                                    ' prompted length, otherwise ACI 3 (green).
                                                    If distanciaTotal > dist Then
                                                        codCor = 1
                                                    End If

                                                    ' A nested transaction inside tr. Its commit only
                                                    ' becomes permanent when the outer tr commits, and
                                                    ' an abort of tr discards these polylines too.
                                                    Using tr3 As Transaction = db.TransactionManager.StartTransaction()
                                                        Dim btl As BlockTable = tr3.GetObject(db.BlockTableId, OpenMode.ForRead)
                                                        Dim btrl As BlockTableRecord = tr3.GetObject(btl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                                                        Dim interJanela_Polyline As New Polyline()

                                                        For Each interJanelaPt As Point2d In interJanela
                                                            ' Inserting each point at index 0 reverses the run,
                                                            ' so the drawn polyline runs from the last steep
                                                            ' point back to the first. All segments are straight
                                                            ' with constant width 1.
                                                            interJanela_Polyline.AddVertexAt(0, interJanelaPt, 0, 1, 1)
                                                        Next

                                                        interJanela_Polyline.Color = Color.FromColorIndex(ColorMethod.ByAci, codCor)
                                                        btrl.AppendEntity(interJanela_Polyline)
                                                        tr3.AddNewlyCreatedDBObject(interJanela_Polyline, True)
                                                        tr3.Commit()
                                                    End Using

                                                End If
                                                ' Clearing here, whether or not anything was drawn,
                                                ' ensures a run never bridges a flat step.
                                                interJanela.Clear()
                                                distanciaTotal = 0
                                            End If
                                            elevAtual = segAtual

                                            ' The sample just taken becomes the origin and
                                            ' reference elevation for the next step.
                                            ptualFnd = New Point3d(vert0.X, vert0.Y, segAtual)
                                        Next

                                        ' Flushes any run still open at the end of the span, so
                                        ' steep runs are always broken at polyline vertices.
                                        If interJanela.Count > 1 Then
                                            Dim codCor As Integer = 3
                                            If distanciaTotal > dist Then
                                                codCor = 1
                                            End If

                                            Using tr2 As Transaction = db.TransactionManager.StartTransaction()
                                                Dim btl As BlockTable = tr2.GetObject(db.BlockTableId, OpenMode.ForRead)
                                                Dim btrl As BlockTableRecord = tr2.GetObject(btl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                                                Dim interJanela_Polyline As New Polyline()

                                                For Each interJanelaPt As Point2d In interJanela
                                                    interJanela_Polyline.AddVertexAt(0, interJanelaPt, 0, 1, 1)
                                                Next

                                                interJanela_Polyline.Color = Color.FromColorIndex(ColorMethod.ByAci, codCor)
                                                btrl.AppendEntity(interJanela_Polyline)
                                                tr2.AddNewlyCreatedDBObject(interJanela_Polyline, True)
                                                tr2.Commit()
                                            End Using

                                            interJanela.Clear()
                                            distanciaTotal = 0
                                        End If

                                    End If

                                    ' vert0 now holds the last sample of the span rather than the
                                    ' original vertex, unless the span was skipped. The elevation
                                    ' is re-read there to seed the next span.
                                    Try
                                        segAtual = g.FindElevationAtXY(vert0.X, vert0.Y)
                                    Catch ex As Exception
                                        segAtual = 0
                                    End Try

                                    elevAtual = segAtual

                                    ptualFnd = New Point3d(vert0.X, vert0.Y, segAtual)

                                    vertice += 1
                                End While

                            End If
                        End If
                    Next

                    ' The single commit that makes all drawn runs from the nested transactions
                    ' permanent.
                    tr.Commit()

                Catch ex As Exception
                    ' Any failure cancels every polyline drawn so far in this command, not just
                    ' the one for the current entity.
                    Ed.WriteMessage(ex.Message)
                    tr.Abort()
                End Try

            Else
                MsgBox(I18n.TXT("@cmd_string55"))
                tr.Abort()
            End If

        End Using


    End Sub

    ''' <summary>
    ''' CLSL command: colours each sampling step of the selected polylines by slope class and
    ''' records the total length per class.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("CLSL")> _
    Public Shared Sub classslc()
        Dim dwg As CivilDocument
        dwg = CivilApplication.ActiveDocument

        Dim dwgnew = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Ed As Editor = dwgnew.Editor

        Using tr As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Dim pts As New Point3dCollection
            Try
                Dim db As Database = dwgnew.Database
                Dim surfaceIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds
                If surfaceIds.Count > 0 Then
                    ' The ranges file has two comma-separated lines: ascending slope thresholds in
                    ' percent, then one ACI colour per class. If it is missing, both arrays stay
                    ' empty and nothing is drawn.
                    Dim FileDecliv As String = "c:\teltano\agrocad\data\RANGES.SLO"
                    Dim strarrTxt1 As String() = New String(-1) {}
                    Dim strarrNumber As String() = New String(-1) {}
                    ' The existence check normalises the separators, but the reader below opens
                    ' the path as written.
                    If IO.File.Exists(FileDecliv.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then
                        Using objReader As New System.IO.StreamReader(FileDecliv)
                        strarrTxt1 = objReader.ReadLine().Split(","c)
                        strarrNumber = objReader.ReadLine().Split(","c)
                        End Using
                    Else
                        Ed.WriteMessage(I18n.TXT("@cmd_string54"))
                    End If

                    ' VB bounds make this array one longer than the colour list, so every class
                    ' index that passes the colour check fits.
                    Dim numDeclividades(strarrNumber.Count) As Double

                    Dim surfaceId As ObjectId = surfaceIds(0)
                    Dim g As TinSurface = surfaceId.GetObject(OpenMode.ForWrite)

                    Dim selOptions As New PromptSelectionOptions
                    selOptions.MessageForAdding = I18n.TXT("@cmd_string57")
                    ' Only entities in the current space can be picked, which matches the model
                    ' space where results are drawn.
                    selOptions.RejectObjectsFromNonCurrentSpace = True
                    Dim selRes As PromptSelectionResult

                    selRes = Ed.GetSelection(selOptions)
                    If selRes.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If
                    ' Here the prompted distance is the sampling step, so larger values give
                    ' coarser classification.
                    Dim segmento As New PromptDistanceOptions(vbCrLf + I18n.TXT("@cmd_string79"))
                    segmento.AllowNegative = False
                    segmento.AllowZero = False
                    segmento.DefaultValue = 10
                    Dim prSegm As PromptDistanceResult = Ed.GetDistance(segmento)
                    If prSegm.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If
                    Dim dist As Double = prSegm.Value

                    Dim objectIds As New ObjectIdCollection(selRes.Value.GetObjectIds())
                    For Each objId As ObjectId In objectIds
                        If objId.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim pl As Polyline = TryCast(tr.GetObject(objId, OpenMode.ForWrite), Polyline)
                            If pl IsNot Nothing Then
                                Dim numVertices As Integer = pl.NumberOfVertices
                                Dim vertice As Integer = 0
                                Dim elevAtual As Double = 0

                                Dim decA As Double

                                Dim segAtual As Double

                                Dim ptualFnd As New Point3d
                                Dim comprimento As Double

                                While vertice < numVertices
                                    Dim vert0 As Point2d = pl.GetPoint2dAt(vertice)
                                    Dim ang As Double = vert0.GetVectorTo(New Point2d(ptualFnd.X, ptualFnd.Y)).Angle

                                    ' Same sampling walk as SLCDEC. A zero elevation at the
                                    ' previous point skips the span.
                                    If elevAtual <> 0 Then
                                        comprimento = Math.Sqrt((vert0.X - ptualFnd.X) ^ 2 + (vert0.Y - ptualFnd.Y) ^ 2)

                                        Dim seg As Double = 1
                                        Dim comp As Double = comprimento
                                        ' For example, with dist 10 a 35-unit span gives seg = 3
                                        ' and comp ≈ 11.67. A span of 10 or less is one step.
                                        If comprimento > dist Then
                                            seg = Math.Truncate(comprimento / dist)
                                            comp = comprimento / seg
                                        End If

                                        vert0 = PolarPoints(New Point2d(ptualFnd.X, ptualFnd.Y), CDbl(ang - Math.PI), comp)
                                        For si = 0 To seg - 1
                                            vert0 = PolarPoints(New Point2d(ptualFnd.X, ptualFnd.Y), CDbl(ang - Math.PI), comp)
                                            Try
                                                segAtual = g.FindElevationAtXY(vert0.X, vert0.Y)
                                            Catch ex As Exception
                                                segAtual = 0
                                            End Try

                                            decA = (Math.Abs(segAtual - elevAtual) / comp) * 100

                                            ' The colours are parsed again on every step. A
                                            ' non-integer entry throws here, and the outer handler
                                            ' aborts the whole command.
                                            Dim listaDEC As New List(Of Integer)
                                            For Each item In strarrNumber
                                                listaDEC.Add(CInt(item))
                                            Next
                                            Dim classeAtual As Integer = 0
                                            Dim classeDEC As Integer = 0

                                            ' Picks the index of the last threshold that is not
                                            ' above the slope. For example, thresholds 0,3,8,20
                                            ' and decA 5.2 give class 1. A slope below every
                                            ' threshold stays in class 0.
                                            For Each item In strarrTxt1
                                                If CDbl(item) <= decA Then
                                                    classeDEC = classeAtual
                                                End If
                                                classeAtual = classeAtual + 1
                                            Next

                                            Dim codCor As Integer = 1
                                            If classeDEC < listaDEC.Count Then
                                                codCor = listaDEC(classeDEC)
                                            Else
                                                ' A class without a matching colour, or a colour of
                                                ' 0 or less, draws nothing and adds no length.
                                                codCor = -1
                                            End If

                                            If codCor > 0 Then
                                                Dim btl As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                                                Dim btrl As BlockTableRecord = tr.GetObject(btl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                                                ' One two-vertex polyline per step, from the
                                                ' previous sample to the new one, added through the
                                                ' outer transaction.
                                                Dim pt As New Polyline
                                                pt.AddVertexAt(0, New Point2d(ptualFnd.X, ptualFnd.Y), 0, 1, 1)
                                                pt.AddVertexAt(0, New Point2d(vert0.X, vert0.Y), 0, 1, 1)
                                                pt.Color = Color.FromColorIndex(ColorMethod.ByAci, codCor)
                                                ' Lengths accumulate across all selected polylines,
                                                ' since the array is declared before the entity
                                                ' loop.
                                                numDeclividades(classeDEC) = numDeclividades(classeDEC) + comp
                                                btrl.AppendEntity(pt)
                                                tr.AddNewlyCreatedDBObject(pt, True)
                                            End If

                                            elevAtual = segAtual
                                            ptualFnd = New Point3d(vert0.X, vert0.Y, segAtual)

                                        Next
                                    End If

                                    ' As in SLCDEC, this re-reads the elevation at the last sample
                                    ' to seed the next span.
                                    Try
                                        segAtual = g.FindElevationAtXY(vert0.X, vert0.Y)
                                    Catch ex As Exception
                                        segAtual = 0
                                    End Try

                                    elevAtual = segAtual

                                    ptualFnd = New Point3d(vert0.X, vert0.Y, segAtual)

                                    vertice += 1
                                End While


                                ' The totals file is overwritten after each processed polyline.
                                ' Its final content is the running totals after the last one, one
                                ' line per array slot in class order.
                                Dim strwrtDec As New System.IO.StreamWriter("c:\teltano\agrocad\data\" & "MEDIDAS_DECLIVIDADES" & ".txt")
                                For items = 0 To numDeclividades.Count - 1
                                    strwrtDec.WriteLine(numDeclividades(items).ToString)
                                Next
                                strwrtDec.Close() 'Close the file
                            End If
                        End If
                    Next
                    ' Queued to run after this command returns, so the legend routine sees the
                    ' committed entities and the totals file.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("(legendec) ", False, True, False)
                Else
                    MsgBox(I18n.TXT("@cmd_string55"))
                End If
                ' The commit also runs after the "no surface" message. In that case it commits an
                ' empty transaction.
                tr.Commit()
            Catch ex As Exception
                Ed.WriteMessage(ex.Message)
                tr.Abort()
            End Try
        End Using

    End Sub


    ''' <summary>
    ''' Adds a single point entity at pt to model space of the active drawing in its own
    ''' transaction.
    ''' </summary>
    Public Shared Sub CriaPonto(ByVal pt As Point3d)
        Dim cDoc As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        Using btr As Transaction = cDoc.TransactionManager.StartTransaction

            Dim cBt As BlockTable = btr.GetObject(cDoc.BlockTableId, OpenMode.ForRead)
            Dim cBtr As BlockTableRecord = btr.GetObject(cBt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' Disposing after AddNewlyCreatedDBObject only closes the object. The point stays in
            ' the database once the transaction commits.
            Using pDoc As New DBPoint(pt)
                cBtr.AppendEntity(pDoc)
                btr.AddNewlyCreatedDBObject(pDoc, True)
            End Using

            ' These are drawing-wide point display settings, so every point in the drawing changes
            ' style and size, not just this one.
            cDoc.Pdmode = 34
            cDoc.Pdsize = 1.0


            btr.Commit()
        End Using

    End Sub

End Class
