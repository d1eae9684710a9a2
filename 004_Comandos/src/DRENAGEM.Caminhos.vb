' Two Civil 3D commands trace flow paths over the first TIN surface of the drawing and draw them
' as polylines in model space. APAG asks for a target grade and, for each picked point, walks the
' surface triangle by triangle. At each step it samples the three edges of the current triangle
' every 0.01 units, scores each sample by its grade, moves to the chosen sample and looks up the
' next triangle 0.1 units further on. It runs that walk twice from the same point, once starting
' on the best sample and once on the runner-up. DESNIVEL shows the DRENAGEM form modally and, when
' the form leaves RODAR set, walks downhill in steps of VL_PASSO, taking the first direction in a
' 2.5-degree sweep whose descent grade lies between MIN_SL and MAX_SL. In both commands the
' surface is read inside one transaction and the polylines are written in separate transactions
' afterwards.
Imports Autodesk.Civil.ApplicationServices
Imports System.Security
Imports System.Security.Permissions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports DORLATIA_Translation_Loader
#Region "FRENAGEM"
Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' For each picked point, traces two paths on the first surface in the drawing, one along the
    ''' best-scoring edge direction and one along the runner-up. Each path with more than one vertex
    ''' is drawn as a 2D polyline. It keeps asking for points until the point prompt is cancelled
    ''' or an exception reaches the Catch at the end of the loop body.
    ''' </summary>
    <CommandMethod("APAG")> _
    Public Sub apag()
        ' The target grade is read once per command run and then reused for every point picked in
        ' the loop below.
        Dim civdoc As CivilDocument = CivilApplication.ActiveDocument
        Dim docc As Document = DocumentManager.MdiActiveDocument
        Dim edd As Editor = docc.Editor
        Dim db As Database = docc.Database
        ' Fallback target grade, in percent, used when the prompt is cancelled or throws; it is
        ' compared with the percent grade sl computed for each sample.
        Dim inSlcorte As Double = -0.5
        Try
            ' A zero grade is refused, negative grades are accepted, and only an OK status
            ' replaces the default.
            Dim pposs As New PromptDoubleOptions(vbCrLf & "Type the slope: ")
            pposs.AllowZero = False
            pposs.AllowNegative = True
            pposs.AllowZero = False
            pposs.DefaultValue = -0.5
            Dim slopeRes As PromptDoubleResult = edd.GetDouble(pposs)
            If slopeRes.Status = PromptStatus.OK Then inSlcorte = slopeRes.Value
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            edd.WriteMessage(ex.Message.ToString())
        End Try
        ' Shared sample variable, overwritten by every edge sample in both passes.
        Dim pointos1 = New Point2d
#Region "3CAMINHOS"
        ' Each round handles one picked point; the loop ends only through an Exit While, on a
        ' cancelled pick or an exception.
        While True
            ' ObjectId.GetObject below opens the surface through this transaction because it is
            ' the top transaction. It is committed after both passes and disposed in Finally, so a
            ' cancelled pick leaves it uncommitted.
            Dim tr As Autodesk.AutoCAD.DatabaseServices.Transaction = DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Dim lista1 As New Point3dCollection
            Dim listasaida As New Point3dCollection
            Try
                Dim ids As ObjectId
                ' Only the first id in the document's surface list is traced.
                ids = civdoc.GetSurfaceIds(0)
                Dim civilsurface As TinSurface = ids.GetObject(OpenMode.ForWrite)
                civilsurface.GetGeneralProperties()
                Dim optpc As New PromptPointOptions("")
                optpc.AllowNone = False
                optpc.Message = vbCrLf & I18n.TXT("@cmd_string53") & " "
                Dim pres As PromptPointResult = edd.GetPoint(optpc)
                ' Cancelling leaves the outer loop, so Finally disposes the transaction and the
                ' drawing code for this round is skipped.
                If pres.Status <> PromptStatus.OK Then Exit While
                Dim pcoleta As Point3d = pres.Value
                Dim nv As Double = 0
                Dim difnv As Double = 0
                Dim sl As Double = 0
                Dim pdestsupsuborigin As Point3d = pcoleta
                Dim ppcurva As Point3d = pcoleta
                ' pcv2, pcv3 and pcv4 hold the best sample of edges 1, 2 and 3. They live outside
                ' the Do loop, so an edge that yields no kept sample in a step keeps the point
                ' from an earlier step or pass.
                Dim pcv2 As Point3d = pcoleta
                Dim pcv3 As Point3d = pcoleta
                Dim pcv4 As Point3d = pcoleta
                ' Only read after a step has stored its heading at the end of the step, so this
                ' starting value is never used as a heading.
                Dim angreforig As Double = -1000
                Dim angdest As Double = -1000
                ' Both lists start with the picked point; lista1 collects pass 0 and listasaida
                ' collects pass 1.
                lista1.Add(pcoleta)
                listasaida.Add(pcoleta)
                ' Pass index: 0 for the best-sample path, 1 for the runner-up path.
                Dim count As Integer = 0
                Do
                    ' lista1 item 0 is always the picked point, so pass 1 restarts from the same
                    ' place as pass 0.
                    pcoleta = lista1.Item(0)
                    ppcurva = pcoleta
                    Dim ftriang As TinSurfaceTriangle
                    ' The starting triangle; later steps replace it with the triangle found just
                    ' past each new vertex.
                    ftriang = civilsurface.FindTriangleAtXY(pcoleta.X, pcoleta.Y)
                    Dim fapt1 As Point3d
                    Dim fapt2 As Point3d
                    Dim fapt3 As Point3d
                    Dim infcont As Integer = 0
                    ' Each iteration is one step of the path, and the path also ends when taDentro
                    ' rejects the current point.
                    While taDentro(civilsurface, New Point2d(pcoleta.X, pcoleta.Y))
                        ' The current point takes the surface elevation, which becomes nv, the
                        ' reference level for every sample grade in this step.
                        pcoleta = New Point3d(pcoleta.X, pcoleta.Y, civilsurface.FindElevationAtXY(pcoleta.X, pcoleta.Y))

                        fapt1 = ftriang.Vertex1.Location
                        fapt2 = ftriang.Vertex2.Location
                        fapt3 = ftriang.Vertex3.Location
                        ' The edge lengths set the sample counts: Truncate(l / 0.01) + 1
                        ' iterations, so an edge 0.253 long gives 26 iterations.
                        Dim l1 As Double = fapt1.DistanceTo(fapt2)
                        Dim l2 As Double = fapt2.DistanceTo(fapt3)
                        Dim l3 As Double = fapt3.DistanceTo(fapt1)

                        ' Edge directions run 1 to 2, 2 to 3 and 3 to 1, so the three loops walk
                        ' the triangle's perimeter in vertex order.
                        Dim angapt1apt2 As Double = Math.Atan2(fapt2.Y - fapt1.Y, fapt2.X - fapt1.X)
                        Dim angapt2apt3 As Double = Math.Atan2(fapt3.Y - fapt2.Y, fapt3.X - fapt2.X)
                        Dim angapt3apt1 As Double = Math.Atan2(fapt1.Y - fapt3.Y, fapt1.X - fapt3.X)

                        nv = pcoleta.Z
                        ' 1000 is the starting score for each edge, and a sample scoring 1000 or
                        ' more can never replace it.
                        Dim difnFa1 As Double = 1000
                        Dim difnFa2 As Double = 1000
                        Dim difnFa3 As Double = 1000
                        Dim difnFa As Double = 1000
                        'apt1 pto1
                        For sua = 0 To Math.Truncate(l1 / 0.01)
                            ' fapt1 is moved to each sample at the end of the iteration, so
                            ' successive 0.01 steps march along the edge; the vertex is reloaded
                            ' from the triangle at the next step.
                            pointos1 = PolarPoints(New Point2d(fapt1.X, fapt1.Y), angapt1apt2, 0.01)
                            ' Leaving the surface stops this edge early, keeping the best sample
                            ' found so far.
                            If taDentro(civilsurface, pointos1) = False Then
                                Exit For
                            End If
                            difnv = civilsurface.FindElevationAtXY(pointos1.X, pointos1.Y)
                            pdestsupsuborigin = New Point3d(pointos1.X, pointos1.Y, difnv)
                            ' Grade in percent from the current point to the sample over their
                            ' horizontal distance, with difnv reused for that distance: a drop of
                            ' 0.02 over 2.0 gives -1. A zero distance would give NaN, which fails
                            ' every comparison, so such a sample is never kept.
                            Dim difn As Double = difnv - nv
                            difnv = pointos1.GetDistanceTo(New Point2d(pcoleta.X, pcoleta.Y))
                            sl = difn / difnv * 100
                            ' Downhill samples score their distance from the target grade: with
                            ' target -0.5, a grade of -2 scores 1.5. Other samples score just
                            ' under 1000, higher for steeper grades, e.g. a grade of 3 scores
                            ' about 999.78, so a downhill sample nearly
                            ' always wins. A score is kept only if it is below the starting 1000.
                            If sl < 0 Then
                                difnFa = Math.Abs(sl - inSlcorte)
                            Else
                                difnFa = (1000 - 1 / (1 + Math.Abs(sl - inSlcorte)))
                            End If
                            Dim criteriov As Boolean = True
                            ' The 30-degree heading filter applies only when ppcurva differs from
                            ' the current point; otherwise every sample is eligible.
                            If ppcurva <> pcoleta Then
                                Dim vetor1 As Vector2d = New Point2d(pcoleta.X, pcoleta.Y).GetVectorTo(New Point2d(ppcurva.X, ppcurva.Y))
                                Dim vetor2 As Vector2d = New Point2d(pcoleta.X, pcoleta.Y).GetVectorTo(pointos1)
                                Dim angvet As Double = vetor1.GetAngleTo(vetor2)
                                If angvet > (30 * (Math.PI / 180)) Then
                                    criteriov = False
                                End If
                            End If
                            If criteriov = True Then
                                If difnFa < difnFa1 Then
                                    difnFa1 = difnFa
                                    pcv2 = pdestsupsuborigin
                                End If
                            End If
                            ' Advance the edge cursor to this sample, so the next PolarPoints call
                            ' starts from here.
                            fapt1 = pdestsupsuborigin
                        Next
                        'apt2 pto2
                        difnFa2 = 1000
                        ' Same sampling and scoring for edge 2, which records its best score and
                        ' sample in difnFa2 and pcv3.
                        For sua = 0 To Math.Truncate(l2 / 0.01)
                            pointos1 = PolarPoints(New Point2d(fapt2.X, fapt2.Y), angapt2apt3, 0.01)
                            If taDentro(civilsurface, pointos1) = False Then
                                Exit For
                            End If
                            difnv = civilsurface.FindElevationAtXY(pointos1.X, pointos1.Y)
                            pdestsupsuborigin = New Point3d(pointos1.X, pointos1.Y, difnv)
                            Dim difn As Double = difnv - nv
                            difnv = pointos1.GetDistanceTo(New Point2d(pcoleta.X, pcoleta.Y))
                            sl = difn / difnv * 100
                            If sl < 0 Then
                                difnFa = Math.Abs(sl - inSlcorte)
                            Else
                                difnFa = (1000 - 1 / (1 + Math.Abs(sl - inSlcorte)))
                            End If
                            Dim criteriov As Boolean = True
                            If ppcurva <> pcoleta Then
                                Dim vetor1 As Vector2d = New Point2d(pcoleta.X, pcoleta.Y).GetVectorTo(New Point2d(ppcurva.X, ppcurva.Y))
                                Dim vetor2 As Vector2d = New Point2d(pcoleta.X, pcoleta.Y).GetVectorTo(pointos1)
                                Dim angvet As Double = vetor1.GetAngleTo(vetor2)
                                If angvet > (30 * (Math.PI / 180)) Then
                                    criteriov = False
                                End If
                            End If
                            If criteriov = True Then
                                If difnFa < difnFa2 Then
                                    difnFa2 = difnFa
                                    pcv3 = pdestsupsuborigin
                                End If
                            End If
                            fapt2 = pdestsupsuborigin
                        Next
                        'apt3 to apt1 pto3
                        difnFa3 = 1000
                        ' Same sampling and scoring for edge 3, which records its best score and
                        ' sample in difnFa3 and pcv4.
                        For sua = 0 To Math.Truncate(l3 / 0.01)
                            pointos1 = PolarPoints(New Point2d(fapt3.X, fapt3.Y), angapt3apt1, 0.01)
                            If taDentro(civilsurface, pointos1) = False Then
                                Exit For
                            End If
                            difnv = civilsurface.FindElevationAtXY(pointos1.X, pointos1.Y)
                            pdestsupsuborigin = New Point3d(pointos1.X, pointos1.Y, difnv)
                            Dim difn As Double = difnv - nv
                            difnv = pointos1.GetDistanceTo(New Point2d(pcoleta.X, pcoleta.Y))
                            sl = difn / difnv * 100
                            If sl < 0 Then
                                difnFa = Math.Abs(sl - inSlcorte)
                            Else
                                difnFa = (1000 - 1 / (1 + Math.Abs(sl - inSlcorte)))
                            End If
                            Dim criteriov As Boolean = True
                            If ppcurva <> pcoleta Then
                                Dim vetor1 As Vector2d = New Point2d(pcoleta.X, pcoleta.Y).GetVectorTo(New Point2d(ppcurva.X, ppcurva.Y))
                                Dim vetor2 As Vector2d = New Point2d(pcoleta.X, pcoleta.Y).GetVectorTo(pointos1)
                                Dim angvet As Double = vetor1.GetAngleTo(vetor2)
                                If angvet > (30 * (Math.PI / 180)) Then
                                    criteriov = False
                                End If
                            End If
                            If criteriov = True Then
                                If difnFa < difnFa3 Then
                                    difnFa3 = difnFa
                                    pcv4 = pdestsupsuborigin
                                End If
                            End If
                            fapt3 = pdestsupsuborigin
                        Next

                        ' An all-zero point here means "not chosen", so a real surface point at
                        ' the origin would be taken as unset.
                        Dim sp12_34 As New Point3d(0, 0, 0)
                        Dim pcv1 As New Point3d(0, 0, 0)
                        Dim CodTR12 As Integer = 0
                        ' Picks the best edge. Ties go to edge 1 over edge 2 and to edge 3 over
                        ' either, so scores 1.5, 2.0 and 1.5 choose edge 3 and CodTR12 = 3.
                        If difnFa1 <= difnFa2 Then
                            sp12_34 = pcv2
                            CodTR12 = 1
                            If difnFa3 <= difnFa1 Then
                                sp12_34 = pcv4
                                CodTR12 = 3
                            End If
                        Else
                            sp12_34 = pcv3
                            CodTR12 = 2
                            If difnFa3 <= difnFa2 Then
                                sp12_34 = pcv4
                                CodTR12 = 3
                            End If
                        End If


                        ' The runner-up is first an edge scoring within 0.1 of the best, tried in
                        ' edge order. With edge 1 best at 1.5 and edge 2 at 1.55, pcv3 is taken.
                        Dim isTriangNear = False
                        Select Case CodTR12
                            Case 1
                                If Math.Abs(difnFa2 - difnFa1) < 0.1 Then
                                    pcv1 = pcv3
                                    isTriangNear = True
                                ElseIf Math.Abs(difnFa3 - difnFa1) < 0.1 Then
                                    pcv1 = pcv4
                                    isTriangNear = True
                                End If
                            Case 2
                                If Math.Abs(difnFa1 - difnFa2) < 0.1 Then
                                    pcv1 = pcv2
                                    isTriangNear = True
                                ElseIf Math.Abs(difnFa3 - difnFa2) < 0.1 Then
                                    pcv1 = pcv4
                                    isTriangNear = True
                                End If
                            Case 3
                                If Math.Abs(difnFa1 - difnFa3) < 0.1 Then
                                    pcv1 = pcv2
                                    isTriangNear = True
                                ElseIf Math.Abs(difnFa2 - difnFa3) < 0.1 Then
                                    pcv1 = pcv3
                                    isTriangNear = True
                                End If
                        End Select
                        ' When no edge was close enough, the runner-up is the lower-scoring of the
                        ' other two edges, with a tie going to the later edge.
                        If pcv1.X = 0 And pcv1.Y = 0 Then
                            If CodTR12 = 1 Then
                                If difnFa2 < difnFa3 Then
                                    pcv1 = pcv3
                                    isTriangNear = True
                                Else
                                    pcv1 = pcv4
                                    isTriangNear = True
                                End If
                            ElseIf CodTR12 = 2 Then
                                If difnFa1 < difnFa3 Then
                                    pcv1 = pcv2
                                    isTriangNear = True
                                Else
                                    pcv1 = pcv4
                                    isTriangNear = True
                                End If
                            ElseIf CodTR12 = 3 Then
                                If difnFa1 < difnFa2 Then
                                    pcv1 = pcv2
                                    isTriangNear = True
                                Else
                                    pcv1 = pcv3
                                    isTriangNear = True
                                End If
                            End If
                        End If
                        ' On the first step the passes diverge: pass 0 moves to the best sample
                        ' and pass 1 to the runner-up.
                        If infcont = 0 Then
                            ppcurva = sp12_34
                            If count = 1 Then
                                ppcurva = pcv1
                            End If
                        Else
                            ' On later steps, Utils.AnguloMenosFechado receives the previous
                            ' heading, the current point, the best sample and the runner-up, and
                            ' returns the next vertex.
                            If isTriangNear Then
                                ppcurva = Utils.AnguloMenosFechado(angreforig, pcoleta, sp12_34, pcv1)
                            Else
                                ppcurva = sp12_34
                            End If
                        End If

                        ' The heading of this step, used to probe past the new vertex and stored
                        ' as the previous heading for the next step.
                        angdest = Math.Atan2(ppcurva.Y - pcoleta.Y, ppcurva.X - pcoleta.X)

                        ' An all-zero next vertex ends the path.
                        If Not (ppcurva.X = 0 And ppcurva.Y = 0 And ppcurva.Z = 0) Then
                            If count = 0 Then
                                ' A vertex already in the pass's list ends the path, so the walk
                                ' stops instead of revisiting points.
                                If Not lista1.Contains(ppcurva) Then
                                    lista1.Add(ppcurva)
                                Else
                                    Exit While
                                End If
                            Else
                                If Not listasaida.Contains(ppcurva) Then
                                    listasaida.Add(ppcurva)
                                Else
                                    Exit While
                                End If
                            End If

                            ' The new vertex lies on a triangle edge, so the next triangle is
                            ' looked up 0.1 units beyond it along the heading.
                            Dim pDestVAux As Point2d = PolarPoints(New Point2d(ppcurva.X, ppcurva.Y), angdest, 0.1)
                            pcoleta = ppcurva

                            If taDentro(civilsurface, New Point2d(pDestVAux.X, pDestVAux.Y)) = False Then
                                Exit While
                            End If

                            ftriang = civilsurface.FindTriangleAtXY(pDestVAux.X, pDestVAux.Y)
                            infcont += 1
                            ' Each pass stops after more than 1000 steps, even if it is still on
                            ' the surface.
                            If infcont > 1000 Then
                                Exit While
                            End If

                            ' Kept as the previous heading for the next step.
                            angreforig = angdest
                        Else
                            Exit While
                        End If
                    End While
                    ' Loop While count <= 1 gives exactly two passes, 0 and 1.
                    count = count + 1

                Loop While count <= 1
                ' Committed only after both passes; the surface is opened for write but not
                ' modified here.
                tr.Commit()
            Catch e As System.Exception
                edd.WriteMessage(e.Message)
                ' An exception aborts the read transaction, and Exit While then ends the whole
                ' command, so this round's paths are not drawn.
                tr.Abort()
                Exit While
            Finally
                tr.Dispose()
            End Try

            ' Path from pass 0, drawn in its own transaction. Only X and Y are used, so the
            ' lightweight polyline lies at zero elevation.
            If lista1.Count > 1 Then
                Using tra3 As Transaction = db.TransactionManager.StartTransaction()
                    Dim btl1 As BlockTable = tra3.GetObject(db.BlockTableId, OpenMode.ForRead)
                    Dim btrl1 As BlockTableRecord = tra3.GetObject(btl1(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                    Try
                        Using pline As New Polyline()
                            For il1 As Integer = 0 To lista1.Count - 1
                                ' Vertex order follows the list, starting at the picked point.
                                pline.AddVertexAt(il1, New Point2d(lista1.Item(il1).X, lista1.Item(il1).Y), 0, 0, 0)
                            Next
                            btrl1.AppendEntity(pline)
                            tra3.AddNewlyCreatedDBObject(pline, True)
                        End Using
                        tra3.Commit()
                    Catch ex As System.Exception
                        edd.WriteMessage(ex.Message)
                        tra3.Abort()
                    End Try
                End Using
            End If

            ' Path from pass 1, drawn the same way and independently, so a failure here does not
            ' remove the pass 0 polyline.
            If listasaida.Count > 1 Then
                Using tra3 As Transaction = db.TransactionManager.StartTransaction()
                    Dim btl1 As BlockTable = tra3.GetObject(db.BlockTableId, OpenMode.ForRead)
                    Dim btrl1 As BlockTableRecord = tra3.GetObject(btl1(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                    Try
                        Using pline As New Polyline()
                            For il1 As Integer = 0 To listasaida.Count - 1
                                pline.AddVertexAt(il1, New Point2d(listasaida.Item(il1).X, listasaida.Item(il1).Y), 0, 0, 0)
                            Next
                            btrl1.AppendEntity(pline)
                            tra3.AddNewlyCreatedDBObject(pline, True)
                        End Using
                        tra3.Commit()
                    Catch ex As System.Exception
                        edd.WriteMessage(ex.Message)
                        tra3.Abort()
                    End Try
                End Using
            End If
        End While
#End Region


    End Sub


    ''' <summary>
    ''' Traces one downhill path from a picked point with the step length and grade range from the
    ''' DRENAGEM form, then marks the start with a point and draws the path as a polyline.
    ''' </summary>
    <CommandMethod("DESNIVEL")> _
    Public Sub cfree2()
        Dim civdoc As CivilDocument = CivilApplication.ActiveDocument
        Dim docc As Document = DocumentManager.MdiActiveDocument
        ' Started before the dialog is shown; GetObject below opens the surface through it as the
        ' top transaction.
        Dim tr As Autodesk.AutoCAD.DatabaseServices.Transaction = DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim edd As Editor = docc.Editor

        Dim listasaida As New Point3dCollection
        Dim db As Database = docc.Database
        Try
            ' ShowDialog blocks until the form closes, and the shared RODAR flag is read
            ' afterwards to decide whether to trace.
            Dim frm As New DRENAGEM
            frm.ShowDialog()
            If DRENAGEM.RODAR Then
                Dim ids As ObjectId
                ids = civdoc.GetSurfaceIds(0)
                Dim civilsurface As TinSurface = ids.GetObject(OpenMode.ForWrite)
                civilsurface.GetGeneralProperties()
                Dim optpc As New PromptPointOptions("")
                optpc.AllowNone = False
                optpc.Message = I18n.TXT("@cmd_string53") & " "
                Dim pres As PromptPointResult = edd.GetPoint(optpc)
                If pres.Status <> PromptStatus.OK Then Exit Sub
                Dim pcoleta = pres.Value
                ' The picked point takes the surface elevation, which becomes the level for the
                ' first descent test.
                pcoleta = New Point3d(pcoleta.X, pcoleta.Y, civilsurface.FindElevationAtXY(pcoleta.X, pcoleta.Y))

                Dim pointos1 = New Point2d

                Dim pdestm As Point3d = pcoleta
                Dim pcoletaR As Point3d = pcoleta

                Dim buscartri As Boolean = True

                ' nv is the elevation of the current point; each accepted step replaces it with
                ' the new point's elevation.
                Dim nv As Double = pcoleta.Z
                Dim difnv As Double = 0
                Dim sl As Double = 0
                Dim angincr As Double = 0
                ' At most 551 steps. Each step records the point found by the previous step, so
                ' the picked point is added first.
                For i = 0 To 550
                    angincr = 0
                    ' An all-zero pcoletaR means the previous step found no direction, and nothing
                    ' is recorded for it.
                    If (pcoletaR.X = 0 And pcoletaR.Y = 0 And pcoletaR.Z = 0) = False Then
                        listasaida.Add(pcoletaR)
                    End If
                    ' Reset to the "nothing found" marker before searching.
                    pcoletaR = New Point3d(0, 0, 0)
                    buscartri = True

                    While buscartri = True
                        ' Sample at distance VL_PASSO from the current point in direction angincr,
                        ' starting at angle 0.
                        pointos1 = PolarPoints((New Point2d(pcoleta.X, pcoleta.Y)), angincr, System.Convert.ToDouble(DRENAGEM.VL_PASSO))
                        ' The first sample rejected by taDentro ends the sweep for this step, even
                        ' if other directions are left.
                        If taDentro(civilsurface, pointos1) Then
                            difnv = civilsurface.FindElevationAtXY(pointos1.X, pointos1.Y)
                            ' Only samples lower than the current point are tested for grade.
                            If difnv < nv Then
                                pdestm = New Point3d(pointos1.X, pointos1.Y, difnv)
                                Dim difn As Double = Math.Abs(difnv - nv)
                                Dim d1ett = pointos1.GetDistanceTo(New Point2d(pcoleta.X, pcoleta.Y))
                                ' Descent grade in percent. With VL_PASSO 2 and a drop of 0.1 the
                                ' grade is 5, accepted when MIN_SL is 1 and MAX_SL is 10, and the
                                ' sweep stops there.
                                sl = difn / d1ett * 100
                                If sl >= System.Convert.ToDouble(DRENAGEM.MIN_SL) And sl <= System.Convert.ToDouble(DRENAGEM.MAX_SL) Then
                                    pcoletaR = pdestm
                                    buscartri = False
                                End If
                            End If
                            ' The sweep advances 2.5 degrees at a time and ends once the angle
                            ' passes 360 degrees.
                            angincr = angincr + (Math.PI / 72)
                            If angincr > (360 * (Math.PI / 180)) Then
                                buscartri = False
                            End If
                        Else
                            buscartri = False
                        End If

                    End While
                    ' The next step starts from the accepted point. If none was found, the current
                    ' point becomes the origin with level 0.
                    pcoleta = pcoletaR
                    nv = pcoleta.Z
                Next

                ' The point found by the last iteration is not added inside the loop, so it is
                ' appended here.
                If (pcoletaR.X = 0 And pcoletaR.Y = 0 And pcoletaR.Z = 0) = False Then
                    listasaida.Add(pcoletaR)
                End If

            End If
            ' Commits the read transaction whether or not RODAR was set; any exception is written
            ' and aborts it.
            tr.Commit()
        Catch e As System.Exception
            edd.WriteMessage(e.Message)
            tr.Abort()
        Finally
            tr.Dispose()
        End Try
        ' Drawing depends only on RODAR, so it also runs after an exception in the tracing block,
        ' whose error is then caught and written below.
        If DRENAGEM.RODAR Then
            Using tra1 As Transaction = db.TransactionManager.StartTransaction()
                Dim btl As BlockTable = tra1.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim btrl As BlockTableRecord = tra1.GetObject(btl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Try
                    ' The DBPoint marks the start of the path with its surface elevation, while
                    ' the polyline keeps only X and Y.
                    Dim acPt3d As Point3d = New Point3d(listasaida.Item(0).X, listasaida.Item(0).Y, listasaida.Item(0).Z)
                    Dim acDbPoint As DBPoint = New DBPoint(acPt3d)
                    btrl.AppendEntity(acDbPoint)
                    tra1.AddNewlyCreatedDBObject(acDbPoint, True)

                    ' The polyline is appended even when the list holds only the picked point.
                    Using pline As New Polyline()
                        For i3 As Integer = 0 To listasaida.Count - 1
                            pline.AddVertexAt(i3, New Point2d(listasaida.Item(i3).X, listasaida.Item(i3).Y), 0, 0, 0)
                        Next
                        btrl.AppendEntity(pline)
                        tra1.AddNewlyCreatedDBObject(pline, True)
                    End Using
                    tra1.Commit()

                Catch ex As System.Exception
                    edd.WriteMessage(ex.Message)
                    tra1.Abort()
                End Try
            End Using
        End If
    End Sub
End Class
#End Region
