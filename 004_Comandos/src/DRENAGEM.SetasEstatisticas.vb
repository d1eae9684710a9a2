' Two Civil 3D commands sample each selected lightweight polyline at a fixed spacing on the
' drawing's first TIN surface. SSUL inserts an arrow block between each pair of consecutive
' samples to show whether the ground falls or rises, and k357 turns each polyline's sampled
' elevations into a row of statistics in LELEV and then opens a STATS dialog. Both run in the same
' order: find a surface, ask for objects, ask for the spacing, then walk the vertices while
' carrying the leftover distance from one segment to the next. DesvioPad supplies k357's standard
' deviation, and Zoom fits or recentres the current view in display coordinates.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports DORLATIA_Translation_Loader
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports System.Math


Partial Public Class DRENAGEM
    Inherits Form

    ' <== Define o nome do comando que é chamado na linha de comando do AutoCAD
    <CommandMethod("SSUL")>
    Public Shared Sub ssul()

        Dim civDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor
        ' Holds the previous vertex. It is declared outside the object loop, but the first vertex
        ' of each polyline sets it before any read, so values never carry over between polylines.
        Dim coordPrevia As Point2d
        Using acTrans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.
                                    TransactionManager.StartTransaction()
            Try
                Dim Coord As New Point3dCollection
                Dim ListaIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds()

                If ListaIds.Count > 0 Then

                    ' Only the first id from GetSurfaceIds is sampled, and it is cast to
                    ' TinSurface. With no surface in the drawing, the message near the end is
                    ' shown instead.
                    Dim IdSuperficie As ObjectId = ListaIds(0)
                    Dim superficie As TinSurface = CType(IdSuperficie.GetObject(OpenMode.ForWrite), TinSurface)


                    Dim pSelOpts As PromptSelectionOptions = New PromptSelectionOptions()
                    pSelOpts.MessageForAdding = I18n.TXT("@cmd_string57") & " "
                    pSelOpts.RejectObjectsFromNonCurrentSpace = True
                    Dim pSelRes As PromptSelectionResult = acEd.GetSelection(pSelOpts)

                    If pSelRes.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If

                    ' The prompt takes a typed value or two picked points and refuses zero and
                    ' negatives, so Dist_Pontos is always positive and the divisions below never
                    ' divide by zero.
                    Dim pDisOptions As PromptDistanceOptions = New PromptDistanceOptions(vbNewLine & I18n.TXT("@cmd_string58") & " ")
                    pDisOptions.AllowNegative = False
                    pDisOptions.AllowNone = False
                    pDisOptions.AllowZero = False
                    pDisOptions.AllowArbitraryInput = True
                    Dim pDisRes As PromptDoubleResult = acEd.GetDistance(pDisOptions)
                    If pDisRes.Status <> PromptStatus.OK Then Exit Sub
                    Dim Dist_Pontos As Double = pDisRes.Value
                    ' Arrows grow with the spacing: a spacing of 10 gives a uniform block scale of
                    ' 2.
                    Dim escala As Double = Dist_Pontos / 5

                    Dim objIds As ObjectIdCollection
                    objIds = New ObjectIdCollection(pSelRes.Value.GetObjectIds())
                    For Each objId As ObjectId In objIds
                        Dim curId As ObjectId = objId
                        ' Dist is the length walked since the last sample and is carried into the
                        ' next segment. It is reset for each object, so each polyline's sampling
                        ' is measured from its own first vertex.
                        Dim Dist As Double = 0
                        Dim Lista_Coord As New List(Of Point3d)
                        ' Only lightweight polylines are sampled, and other objects yield no
                        ' points. Because only 2D vertex positions are read, bulges are ignored
                        ' and arc segments are walked along their chords.
                        If curId.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim poly As Polyline = TryCast(acTrans.GetObject(curId, OpenMode.ForWrite), Polyline)
                            If poly IsNot Nothing Then
                                Dim numVerts As Integer = poly.NumberOfVertices
                                Dim offset As Integer = 0

                                Dim cota As Double
                                Dim NewDistance As Double = 0
                                Do While offset < numVerts
                                    Dim coord2d As Point2d = poly.GetPoint2dAt(offset)
                                    Dim coordAnterior As Point2d = coord2d
                                    ' The first vertex is sampled directly. Each later vertex
                                    ' closes a straight segment from coordPrevia, and that segment
                                    ' is sampled at the fixed spacing.
                                    If offset > 0 Then
                                        Dim angulo = Math.Atan2(coord2d.Y - coordPrevia.Y, coord2d.X - coordPrevia.X) * 180 / PI


                                        Dim DistH As Double = System.Math.Sqrt(Math.Pow(Math.Abs(coord2d.X - coordPrevia.X), 2) + Math.Pow(Math.Abs(coord2d.Y - coordPrevia.Y), 2))

                                        ' With a spacing of 10 and a first segment 25 long,
                                        ' Resultado is trunc(25/10) = 2, so samples fall at 10 and
                                        ' 20 and Dist becomes 5. On a next segment 12 long,
                                        ' trunc(17/10) = 1 and NewDistance = 10 - 5 = 5, so that
                                        ' segment is sampled 5 from its start and Dist becomes 7.
                                        Dim Resultado As Double = Math.Truncate((DistH + Dist) / Dist_Pontos)
                                        NewDistance = Dist_Pontos - Dist
                                        angulo = angulo / 180 * PI
                                        Dist = DistH + Dist - Resultado * Dist_Pontos
                                        Try
                                            cota = superficie.FindElevationAtXY(coordAnterior.X, coordAnterior.Y)
                                        Catch
                                            cota = 0
                                        End Try

                                        ' Each sample is a polar offset of NewDistance from the
                                        ' segment start along angulo, and NewDistance steps by the
                                        ' spacing. When Resultado is 0 (a short segment), the loop
                                        ' does not run and the whole length goes into Dist.
                                        For k = 0 To Resultado - 1
                                            Try
                                                cota = superficie.FindElevationAtXY(PolarPoints(coordPrevia, angulo, NewDistance).X, PolarPoints(coordPrevia, angulo, NewDistance).Y)
                                            Catch
                                                cota = 0
                                            End Try

                                            ' A failed lookup (a point off the surface) gives 0,
                                            ' so points whose elevation is zero or below are
                                            ' dropped. The next arrow then spans the gap between
                                            ' the samples that remain.
                                            If cota > 0 Then
                                                Lista_Coord.Add(New Point3d(PolarPoints(coordPrevia, angulo, NewDistance).X, PolarPoints(coordPrevia, angulo, NewDistance).Y, cota))
                                            End If
                                            NewDistance = NewDistance + Dist_Pontos
                                        Next

                                    Else
                                        Try
                                            cota = superficie.FindElevationAtXY(coord2d.X, coord2d.Y)
                                        Catch
                                            cota = 0
                                        End Try

                                        If cota > 0 Then
                                            Lista_Coord.Add(New Point3d(coord2d.X, coord2d.Y, cota))
                                        End If
                                    End If
                                    ' coordAnterior still holds the current vertex, so it becomes
                                    ' the start of the next segment.
                                    coordPrevia = New Point2d(coordAnterior.X, coordAnterior.Y)
                                    offset = offset + 1
                                Loop


                            End If
                        End If

                        ' One arrow goes between each pair of consecutive kept samples, placed at
                        ' their plan midpoint with Z 0. Fewer than two samples gives no arrow for
                        ' that object.
                        For i = 1 To Lista_Coord.Count - 1
                            Dim pto_media As New Point3d((Lista_Coord(i - 1).X + Lista_Coord(i).X) / 2, (Lista_Coord(i - 1).Y + Lista_Coord(i).Y) / 2, 0)

                            ' Each arrow is added in its own transaction nested inside acTrans.
                            ' Its commit only lasts if acTrans commits later, so an exception
                            ' anywhere afterwards rolls back every arrow from this run.
                            Using acTrans_bloco As Transaction = acCurDb.TransactionManager.StartTransaction()
                                Dim acBlkTbl As BlockTable
                                acBlkTbl = acTrans_bloco.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

                                Dim acBlkTblRec As BlockTableRecord
                                Dim selectedBlock As ObjectId = ObjectId.Null
                                ' SETA-N is used when elevation stays level or falls from the
                                ' previous sample to the current one, and SETA-I when it rises.
                                ' Both block definitions must be present in the drawing's block
                                ' table.
                                If Lista_Coord(i).Z <= Lista_Coord(i - 1).Z Then
                                    selectedBlock = acBlkTbl("SETA-N")
                                Else
                                    selectedBlock = acBlkTbl("SETA-I")
                                End If

                                If selectedBlock <> ObjectId.Null Then

                                    Using acBlckRef As BlockReference = New BlockReference(pto_media, selectedBlock)

                                        ' Set the scale factor for the block reference object
                                        Dim sfVector As Scale3d = New Scale3d(escala)

                                        ' The rotation that follows converts to degrees and
                                        ' straight back, so it equals the plan angle in radians
                                        ' from the previous sample to the current one. Arrows
                                        ' therefore point in the direction the polyline was drawn.
                                        acBlckRef.ScaleFactors = sfVector
                                        ' Rotate the block reference

                                        acBlckRef.Rotation = (Math.Atan2(Lista_Coord(i).Y - Lista_Coord(i - 1).Y, Lista_Coord(i).X - Lista_Coord(i - 1).X) * 180 / PI) / 180 * PI
                                        ' Add the block reference

                                        acBlkTblRec = acTrans_bloco.GetObject(acCurDb.CurrentSpaceId, OpenMode.ForWrite)
                                        ' The arrow goes into whichever space is current, which
                                        ' matches the selection filter that rejects objects from
                                        ' other spaces.
                                        acBlkTblRec.AppendEntity(acBlckRef)
                                        acTrans_bloco.AddNewlyCreatedDBObject(acBlckRef, True)
                                    End Using
                                End If

                                ' Save the new object to the database
                                acTrans_bloco.Commit()
                            End Using

                        Next

                    Next

                Else
                    ' Shown when the drawing has no surface at all. The transaction is still
                    ' committed, though nothing was changed.
                    MsgBox(I18n.TXT("@cmd_string55"))
                End If

                ' Save the new object to the database
                acTrans.Commit()

            Catch ex As System.Exception
                ' Any exception is written to the command line, and aborting here discards
                ' everything done in this run.
                acEd.WriteMessage(ex.Message)
                acTrans.Abort()
            End Try
        End Using
    End Sub

    <CommandMethod("k357")>
    Public Shared Sub estat_desvios_Z()

        ' Sampling below repeats SSUL step for step. The difference is that each kept elevation is
        ' also copied into lista_Z, and no blocks are inserted.
        Dim civDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor
        Dim coordPrevia As Point2d

        ' Recreated on every run, so LELEV holds rows only for the polylines processed this time.
        LELEV = New List(Of Object())

        Using acTrans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.
                                    TransactionManager.StartTransaction()
            Try
                Dim Coord As New Point3dCollection
                Dim ListaIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds()

                If ListaIds.Count > 0 Then
                    Dim IdSuperficie As ObjectId = ListaIds(0)
                    Dim superficie As TinSurface = CType(IdSuperficie.GetObject(OpenMode.ForWrite), TinSurface)
                    Dim pSelOpts As PromptSelectionOptions = New PromptSelectionOptions()
                    pSelOpts.MessageForAdding = I18n.TXT("@cmd_string57") & " "
                    pSelOpts.RejectObjectsFromNonCurrentSpace = True
                    Dim pSelRes As PromptSelectionResult = acEd.GetSelection(pSelOpts)
                    If pSelRes.Status <> PromptStatus.OK Then
                        Exit Sub
                    End If
                    Dim pDisOptions As PromptDistanceOptions = New PromptDistanceOptions(vbNewLine & I18n.TXT("@cmd_string58") & " ")
                    pDisOptions.AllowNegative = False
                    pDisOptions.AllowNone = False
                    pDisOptions.AllowZero = False
                    pDisOptions.AllowArbitraryInput = True
                    Dim pDisRes As PromptDoubleResult = acEd.GetDistance(pDisOptions)
                    If pDisRes.Status <> PromptStatus.OK Then Exit Sub
                    Dim Dist_Pontos As Double = pDisRes.Value
                    Dim escala As Double = Dist_Pontos / 5
                    Dim objIds As ObjectIdCollection
                    objIds = New ObjectIdCollection(pSelRes.Value.GetObjectIds())
                    For Each objId As ObjectId In objIds
                        Dim curId As ObjectId = objId
                        Dim Dist As Double = 0
                        Dim Lista_Coord As New List(Of Point3d)
                        ' Receives exactly the elevations that pass the cota > 0 test, in the same
                        ' order as Lista_Coord, until it is sorted.
                        Dim lista_Z As New List(Of Double)
                        If curId.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim poly As Polyline = TryCast(acTrans.GetObject(curId, OpenMode.ForWrite), Polyline)
                            If poly IsNot Nothing Then
                                Dim numVerts As Integer = poly.NumberOfVertices
                                Dim offset As Integer = 0


                                Dim cota As Double
                                Dim NewDistance As Double = 0
                                Do While offset < numVerts
                                    Dim coord2d As Point2d = poly.GetPoint2dAt(offset)
                                    Dim coordAnterior As Point2d = coord2d
                                    If offset > 0 Then
                                        Dim angulo = Math.Atan2(coord2d.Y - coordPrevia.Y, coord2d.X - coordPrevia.X) * 180 / PI


                                        Dim DistH As Double = System.Math.Sqrt(Math.Pow(Math.Abs(coord2d.X - coordPrevia.X), 2) + Math.Pow(Math.Abs(coord2d.Y - coordPrevia.Y), 2))

                                        Dim Resultado As Double = Math.Truncate((DistH + Dist) / Dist_Pontos)
                                        NewDistance = Dist_Pontos - Dist
                                        angulo = angulo / 180 * PI
                                        Dist = DistH + Dist - Resultado * Dist_Pontos
                                        Try
                                            cota = superficie.FindElevationAtXY(coordAnterior.X, coordAnterior.Y)
                                        Catch
                                            cota = 0
                                        End Try

                                        For k = 0 To Resultado - 1
                                            Try
                                                cota = superficie.FindElevationAtXY(PolarPoints(coordPrevia, angulo, NewDistance).X, PolarPoints(coordPrevia, angulo, NewDistance).Y)
                                            Catch
                                                cota = 0
                                            End Try

                                            If cota > 0 Then
                                                Lista_Coord.Add(New Point3d(PolarPoints(coordPrevia, angulo, NewDistance).X, PolarPoints(coordPrevia, angulo, NewDistance).Y, cota))
                                                lista_Z.Add(cota)
                                            End If
                                            NewDistance = NewDistance + Dist_Pontos
                                        Next

                                    Else
                                        Try
                                            cota = superficie.FindElevationAtXY(coord2d.X, coord2d.Y)
                                        Catch
                                            cota = 0
                                        End Try


                                        If cota > 0 Then
                                            Lista_Coord.Add(New Point3d(coord2d.X, coord2d.Y, cota))
                                            lista_Z.Add(cota)
                                        End If
                                    End If
                                    coordPrevia = New Point2d(coordAnterior.X, coordAnterior.Y)
                                    offset = offset + 1
                                Loop


                                '------------------------------------------------------------------ECUACAO

                                lista_Z.Sort()
                                ' The statistics use only the kept elevations of this polyline, so
                                ' points off the surface or at or below zero do not count.
                                Dim Sum_Z As Double = 0
                                Dim Min_Z As Double = 0
                                Dim Max_Z As Double = 0
                                Dim Med_Z As Double = 0
                                Dim Med2_Z As Double = 0
                                Dim Mod_Z As Double = 0
                                Dim Var_Z As Double = 0
                                Dim Desv_Z As Double = 0

                                ' Min throws on an empty list, for example when no sample lands on
                                ' the surface. The outer Catch then reports it, and no dialog
                                ' opens for that run.
                                Min_Z = lista_Z.Min
                                Max_Z = lista_Z.Max
                                Med_Z = lista_Z.Average
                                ' The median relies on the Sort above. For four values 1, 2, 3 and
                                ' 4, soma is 2 and the result is (3 + 2) / 2 = 2.5. For three
                                ' values, soma is 1 and the middle value is taken.
                                Dim soma As Integer = lista_Z.Count \ 2


                                If lista_Z.Count Mod 2 = 0 Then
                                    Med2_Z = (lista_Z.ElementAt(soma) + lista_Z.ElementAt(soma - 1)) / 2
                                Else
                                    Med2_Z = lista_Z.ElementAt(soma)
                                End If

                                For Each valor As Double In lista_Z
                                    Sum_Z = Sum_Z + valor
                                Next

                                ' Groups form on exact Double equality, and ties keep their
                                ' first-seen order. Because the list is sorted, a tie returns the
                                ' smallest tied value, and all-distinct data returns the minimum.
                                Mod_Z = lista_Z.GroupBy(Function(n) n).OrderByDescending(Function(g) g.Count()).Select(Function(g) g.Key).FirstOrDefault()
                                For Each valor As Double In lista_Z
                                    ' This is a population variance, divided by the count rather
                                    ' than count minus one. For 2 and 4 the mean is 3 and the
                                    ' variance is (1 + 1) / 2 = 1.
                                    Var_Z = Var_Z + (Math.Pow(valor - Med_Z, 2) / lista_Z.Count)
                                Next
                                Desv_Z = DesvioPad(lista_Z)

                                ' Row layout is count, minimum, maximum, range, mean, mode,
                                ' median, variance, standard deviation, and the polyline handle as
                                ' text.
                                LELEV.Add({lista_Z.Count, Min_Z, Max_Z, Max_Z - Min_Z, Med_Z, Mod_Z, Med2_Z, Var_Z, Desv_Z, poly.Handle.ToString})
                            End If
                        End If
                    Next
                    ' Opened once, after every selected object has been processed, so all of this
                    ' run's rows are in LELEV first.
                    Application.ShowModelessDialog(New STATS)
                Else
                    MsgBox(I18n.TXT("@cmd_string55"))
                End If

                ' Save the new object to the database
                acTrans.Commit()

            Catch ex As System.Exception
                acEd.WriteMessage(ex.Message)
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns the population standard deviation, the square root of the mean squared difference
    ''' from the mean. For 2 and 4 it is sqrt((1 + 1) / 2) = 1, which agrees with Var_Z.
    ''' </summary>
    Public Shared Function DesvioPad(ByVal data As List(Of Double)) As Double
        Dim media As Double = 0.0
        Dim soma As Double = 0.0
        Dim num As Integer = data.Count

        For i = 0 To num - 1
            media = media + data(i)
        Next
        ' With an empty list, num is 0 and this Double division gives NaN, so NaN is returned
        ' rather than an exception.
        media = media / num

        For i = 0 To num - 1
            soma = soma + (data(i) - media) * (data(i) - media)
        Next
        Return System.Math.Sqrt(soma / num)
    End Function

    ''' <summary>
    ''' Passing pMin and pMax both at the origin fits the drawing extents. A pCenter away from the
    ''' origin recentres a view of the current size, and dFactor multiplies the resulting size, with
    ''' 0 leaving the size unchanged.
    ''' </summary>
    Public Shared Sub Zoom(pMin As Point3d, pMax As Point3d, pCenter As Point3d, dFactor As Double)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        ' CVPORT 1 is the paper-space viewport itself, which is why paper extents are used in that
        ' branch. A model-space viewport inside a layout falls through to the model extents.
        Dim iView As Integer = Convert.ToInt32(Application.GetSystemVariable("CVPORT"))

        If db.TileMode = True Then
            If (pMin.Equals(New Point3d())) And (pMax.Equals(New Point3d())) Then
                pMin = db.Extmin
                pMax = db.Extmax
            End If
        ElseIf iView = 1 Then
            If (pMin.Equals(New Point3d())) And (pMax.Equals(New Point3d())) Then
                pMin = db.Pextmin
                pMax = db.Pextmax
            End If
        Else
            If (pMin.Equals(New Point3d())) And (pMax.Equals(New Point3d())) Then
                pMin = db.Extmin
                pMax = db.Extmax
            End If
        End If

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Using view As ViewTableRecord = ed.GetCurrentView()
                Dim extents As Extents3d
                Dim matWCS2DCS As Matrix3d
                ' The matrix is built as display-to-world: plane orientation, then a shift to the
                ' target, then removal of the twist. The Inverse call below turns it into
                ' world-to-display.
                matWCS2DCS = Matrix3d.PlaneToWorld(view.ViewDirection)
                matWCS2DCS = Matrix3d.Displacement(view.Target - Point3d.Origin) * matWCS2DCS
                matWCS2DCS = Matrix3d.Rotation(-view.ViewTwist, view.ViewDirection, view.Target) * matWCS2DCS

                ' A centre at the origin cannot be requested, because it is read as no centre.
                ' When a centre is given, the corners become a box of the current view size around
                ' it.
                If pCenter.DistanceTo(Point3d.Origin) <> 0 Then
                    pMin = New Point3d(pCenter.X - (view.Width / 2), pCenter.Y - (view.Height / 2), 0)
                    pMax = New Point3d((view.Width / 2) + pCenter.X, (view.Height / 2) + pCenter.Y, 0)
                End If

                ' A temporary Line's Bounds gives a box with ordered minimum and maximum corners,
                ' whichever order pMin and pMax were passed in.
                Using acLine As New Line(pMin, pMax)
                    extents = New Extents3d(acLine.Bounds.Value.MinPoint, acLine.Bounds.Value.MaxPoint)
                End Using

                Dim viewRatio As Double
                viewRatio = (view.Width / view.Height)
                matWCS2DCS = matWCS2DCS.Inverse()
                extents.TransformBy(matWCS2DCS)

                Dim width As Double
                Dim height As Double
                Dim center As Point2d

                If pCenter.DistanceTo(Point3d.Origin) <> 0 Then
                    width = view.Width
                    height = view.Height

                    ' The centre is converted to display coordinates only when dFactor is 0.
                    ' Otherwise it is used as given.
                    If dFactor = 0 Then
                        pCenter = pCenter.TransformBy(matWCS2DCS)
                    End If

                    center = New Point2d(pCenter.X, pCenter.Y)
                Else
                    width = (extents.MaxPoint.X - extents.MinPoint.X)
                    height = (extents.MaxPoint.Y - extents.MinPoint.Y)
                    center = New Point2d(((extents.MaxPoint.X + extents.MinPoint.X) * 0.5), ((extents.MaxPoint.Y + extents.MinPoint.Y) * 0.5))
                End If

                ' This keeps the viewport's aspect ratio. With a ratio of 2 and extents 100 wide
                ' by 20 high, 100 > 40, so height becomes 50. A taller box keeps its height, and
                ' the width stays as computed.
                If width > (height * viewRatio) Then height = width / viewRatio

                If dFactor <> 0 Then
                    view.Height = height * dFactor
                    view.Width = width * dFactor
                End If

                view.CenterPoint = center
                ' The view change is applied through the editor, and the transaction only wraps
                ' the view record's use, so no database objects are modified.
                ed.SetCurrentView(view)
            End Using

            tr.Commit()
        End Using
    End Sub


End Class
