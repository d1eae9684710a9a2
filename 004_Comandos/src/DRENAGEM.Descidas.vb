' Traces flow paths down a TIN surface from points the user picks and draws each path as a 2D
' polyline in model space. One command asks once for a target slope in percent, then repeats until
' a point prompt is cancelled or fails. For each pick it walks the surface one triangle at a time,
' twice: the first path follows the best-scoring direction and the second starts along the
' runner-up. At each step, points sampled along the triangle edges are scored against the target
' slope, and the walk moves to the winner. Each path is built in its own point collection and
' drawn in its own transaction after the surface transaction ends.
Imports System.Math
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports DORLATIA_Translation_Loader


Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form


#Region "DESCIDAS D'AGUA"
    ''' <summary>
    ''' Registers the NDRE command; the slope is asked for once per run, and the point loop below
    ''' repeats until a pick is cancelled.
    ''' </summary>
    <CommandMethod("NDRE")>
    Public Sub ndre()
        Dim doc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim com As Editor = acDoc.Editor
        Dim db As Database = acDoc.Database
        ' If the slope prompt is cancelled or fails, the default -0.5 stays in use; a negative
        ' value means a downhill target.
        Dim declividade As Double = -0.5
        Try
            Dim pdo As New PromptDoubleOptions(vbCrLf & "Type the slope: ")
            pdo.AllowZero = False
            pdo.AllowNegative = True
            pdo.AllowZero = False
            pdo.DefaultValue = -0.5
            Dim pdr As PromptDoubleResult = com.GetDouble(pdo)
            If pdr.Status = PromptStatus.OK Then declividade = pdr.Value
        Catch acadEx As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here, so the command goes on to the point
            ' loop with the default slope.
            com.WriteMessage(acadEx.Message.ToString)
        End Try

        '***********************************************
        'INICIANDO DESCIDAS COM LOOP
        While True
            ' One transaction per pick holds the surface open while both paths are traced; it is
            ' committed or aborted before anything is drawn.
            Dim T As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Dim Vertices As New Point3dCollection
            Dim Pontos As New Point3dCollection
            Try
                ' Uses the first surface in the drawing; if it is missing or not a TIN surface,
                ' the catch below ends the command.
                Dim acTINSurf As TinSurface = DirectCast(doc.GetSurfaceIds(0).GetObject(OpenMode.ForWrite), TinSurface)

                Dim propsgerais As SurfaceGeneralProperties = acTINSurf.GetGeneralProperties

                'OBTÉM PONTO DE INÍCIO DA MÁXIMA DECLIVIDADE
                Dim ppo As New PromptPointOptions("")
                ppo.AllowNone = False
                ppo.Message = vbCrLf & I18n.TXT("@cmd_string53") & " "
                Dim ppr As PromptPointResult = com.GetPoint(ppo)
                ' Cancelling or ending the pick leaves the outer loop, so this is the only normal
                ' way out of the command.
                If ppr.Status <> PromptStatus.OK Then
                    T.Abort()
                    Exit While
                End If
                Dim Pt_Ini As Point3d = ppr.Value()

                'CRIA OS PONTOS
                Dim pt1 As Point2d
                ' These values live outside the triangle loop, so an edge with no sample inside
                ' the surface keeps its score of 1000 and its point from the previous triangle.
                Dim Z1, Altura, Distancia, Decliv, DifCota As Double
                Dim ptZ = Pt_Ini, TriPt1Z = Pt_Ini, TriPt2Z = Pt_Ini, TriPt3Z = Pt_Ini
                ' The value -1000 marks "no previous heading"; ang1 is set before
                ' AnguloMenosFechado first reads it, because that call happens only when AuxPts is
                ' above zero.
                Dim ang1 As Double = -1000, angrad As Double = -1000
                Dim Decliv1abs, Decliv2abs, Decliv3abs As Double

                ' Both collections start with the picked point so that each drawn polyline begins
                ' at the pick; Vertices(0) is also the restart point for the second pass.
                Vertices.Add(Pt_Ini)
                Pontos.Add(Pt_Ini)
                Dim PontoIni = Pt_Ini

                Dim contadordescidas = 0
                ' Two passes: pass 0 fills Vertices and pass 1 fills Pontos, and the only
                ' difference between them is the first direction chosen.
                While contadordescidas <= 1
                    Pt_Ini = Vertices(0)
                    ' The starting triangle is the one under the pick; later triangles come from
                    ' the probe point at the end of each step.
                    Dim triangle As TinSurfaceTriangle = acTINSurf.FindTriangleAtXY(Pt_Ini.X, Pt_Ini.Y)

                    ' AuxPts counts the steps of this pass, starting from zero, and selects the
                    ' first-step rule below.
                    Dim AuxPts = 0
                    While taDentro(acTINSurf, New Point2d(Pt_Ini.X, Pt_Ini.Y))
                        ' Replaces Z with the surface elevation, so every slope in this step is
                        ' measured from a point on the surface.
                        Pt_Ini = New Point3d(Pt_Ini.X, Pt_Ini.Y, acTINSurf.FindElevationAtXY(Pt_Ini.X, Pt_Ini.Y))
                        'Na, Nb e Nc são as distâncias laterais
                        Dim TriPt1 As Point3d = triangle.Vertex1.Location
                        Dim TriPt2 As Point3d = triangle.Vertex2.Location
                        Dim TriPt3 As Point3d = triangle.Vertex3.Location
                        Dim Na As Double = TriPt1.DistanceTo(TriPt2)
                        Dim Nb As Double = TriPt2.DistanceTo(TriPt3)
                        Dim Nc As Double = TriPt3.DistanceTo(TriPt1)

                        'ângulo de cada lado do triângulo
                        Dim Ang_Tri_1 As Double = System.Math.Atan2(TriPt2.Y - TriPt1.Y, TriPt2.X - TriPt1.X)
                        Dim Ang_Tri_2 As Double = System.Math.Atan2(TriPt3.Y - TriPt2.Y, TriPt3.X - TriPt2.X)
                        Dim Ang_Tri_3 As Double = System.Math.Atan2(TriPt1.Y - TriPt3.Y, TriPt1.X - TriPt3.X)

                        Z1 = Pt_Ini.Z
                        Dim ElevB As Double, ElevA As Double = 1000, ElevC2 As Double
                        Decliv1abs = 1000
                        '****CÁLCULO PRIMEIRO LADO
                        For i = 0 To Truncate(Na / 0.01)
                            pt1 = PolarPoints(New Point2d(TriPt1.X, TriPt1.Y), Ang_Tri_1, 0.01)
                            If taDentro(acTINSurf, pt1) Then
                                Altura = acTINSurf.FindElevationAtXY(pt1.X, pt1.Y)   'GERA O PONTO Z
                                ptZ = New Point3d(pt1.X, pt1.Y, Altura)
                                DifCota = Altura - Z1
                                Distancia = pt1.GetDistanceTo(New Point2d(Pt_Ini.X, Pt_Ini.Y))
                                ' Slope in percent from the current point to the sample; for
                                ' example, a drop of 0.02 over 4.0 gives -0.5.
                                Decliv = (DifCota / Distancia) * 100
                                ' Score: a downhill sample scores its distance from the target
                                ' slope, and an uphill one scores about 1000 minus its gap. With
                                ' target -0.5, a sample at -0.8 scores 0.3 and one at +2 scores
                                ' 997.5, so uphill samples lose to nearly every downhill one.
                                If Decliv < 0 Then
                                    ElevA = Abs(Decliv - declividade)
                                Else
                                    ElevA = 1000 - (Decliv - declividade)
                                End If
                                If ElevA < Decliv1abs Then
                                    Decliv1abs = ElevA
                                    TriPt1Z = ptZ
                                End If
                                ' Moves the walk start to this sample, so the next PolarPoints
                                ' call advances another 0.01 along the edge.
                                TriPt1 = ptZ
                            Else
                                ' The first sample outside the surface ends the scan of this edge,
                                ' and the best score found so far stands.
                                Exit For
                            End If
                        Next
                        '****CÁLCULO SEGUNDO LADO
                        ElevB = 1000
                        Decliv2abs = 1000
                        For i = 0 To Truncate(Nb / 0.01)
                            pt1 = PolarPoints(New Point2d(TriPt2.X, TriPt2.Y), Ang_Tri_2, 0.01)
                            If taDentro(acTINSurf, pt1) Then
                                Altura = acTINSurf.FindElevationAtXY(pt1.X, pt1.Y)   'GERA O PONTO Z
                                ptZ = New Point3d(pt1.X, pt1.Y, Altura)
                                DifCota = Altura - Z1
                                Distancia = pt1.GetDistanceTo(New Point2d(Pt_Ini.X, Pt_Ini.Y))
                                Decliv = (DifCota / Distancia) * 100
                                If Decliv < 0 Then
                                    ElevB = Abs(Decliv - declividade)
                                Else
                                    ElevB = 1000 - (Decliv - declividade)
                                End If
                                If ElevB < Decliv2abs Then
                                    Decliv2abs = ElevB
                                    TriPt2Z = ptZ
                                End If
                                TriPt2 = ptZ
                            Else
                                Exit For
                            End If
                        Next
                        '****CÁLCULO TERCEIRO LADO
                        ElevC2 = 1000
                        Decliv3abs = 1000
                        For i = 0 To Truncate(Nc / 0.01)
                            pt1 = PolarPoints(New Point2d(TriPt3.X, TriPt3.Y), Ang_Tri_3, 0.01)
                            If taDentro(acTINSurf, pt1) Then
                                Altura = acTINSurf.FindElevationAtXY(pt1.X, pt1.Y)   'GERA O PONTO Z
                                ptZ = New Point3d(pt1.X, pt1.Y, Altura)
                                DifCota = Altura - Z1
                                Distancia = pt1.GetDistanceTo(New Point2d(Pt_Ini.X, Pt_Ini.Y))
                                Decliv = (DifCota / Distancia) * 100
                                If Decliv < 0 Then
                                    ElevC2 = Abs(Decliv - declividade)
                                Else
                                    ElevC2 = 1000 - (Decliv - declividade)
                                End If
                                If ElevC2 < Decliv3abs Then
                                    Decliv3abs = ElevC2
                                    TriPt3Z = ptZ
                                End If
                                TriPt3 = ptZ
                            Else
                                Exit For
                            End If
                        Next

                        'Seleciona a direção de descida:
                        Dim CoordTri As New Point3d(0, 0, 0)
                        Dim CoordTri2 As New Point3d(0, 0, 0)
                        Dim CoordTrianguloSel = 0
                        '****************
                        If Decliv1abs <= Decliv2abs Then
                            CoordTri = TriPt1Z
                            CoordTrianguloSel = 1
                            If Decliv3abs <= Decliv1abs Then
                                CoordTri = TriPt3Z
                                CoordTrianguloSel = 3
                            End If
                        Else
                            CoordTri = TriPt2Z
                            CoordTrianguloSel = 2
                            If Decliv3abs <= Decliv2abs Then
                                CoordTri = TriPt3Z
                                CoordTrianguloSel = 3
                            End If
                        End If

                        Dim Cond_mesmaDecSinal = False

                        ' The second candidate is an edge whose score is within 0.1 of the winner,
                        ' checked in the order written. For example, winner 1 at 0.30 with edge 2
                        ' at 0.35 takes edge 2.
                        Select Case CoordTrianguloSel
                            Case 1
                                '***CASO HAJA 3 DECLIVIDADES MUITO PRÓXIMAS
                                If (Abs(Decliv2abs - Decliv1abs) < 0.1) Then
                                    CoordTri2 = TriPt2Z
                                    Cond_mesmaDecSinal = True
                                ElseIf (Abs(Decliv3abs - Decliv1abs) < 0.1) Then
                                    CoordTri2 = TriPt3Z
                                    Cond_mesmaDecSinal = True
                                End If
                            Case 2
                                '***CASO HAJA 3 DECLIVIDADES MUITO PRÓXIMAS
                                If (Abs(Decliv1abs - Decliv2abs) < 0.1) Then
                                    CoordTri2 = TriPt1Z
                                    Cond_mesmaDecSinal = True
                                ElseIf (Abs(Decliv3abs - Decliv2abs) < 0.1) Then
                                    CoordTri2 = TriPt3Z
                                    Cond_mesmaDecSinal = True
                                End If
                            Case 3
                                '***CASO HAJA 3 DECLIVIDADES MUITO PRÓXIMAS
                                If (Abs(Decliv1abs - Decliv3abs) < 0.1) Then
                                    CoordTri2 = TriPt1Z
                                    Cond_mesmaDecSinal = True
                                ElseIf (Abs(Decliv2abs - Decliv3abs) < 0.1) Then
                                    CoordTri2 = TriPt2Z
                                    Cond_mesmaDecSinal = True
                                End If
                        End Select

                        ' A second candidate still at the origin means no near tie was found; the
                        ' lower-scoring of the two other edges is taken instead, and the later
                        ' edge wins a tie.
                        If CoordTri2.X = 0 And CoordTri2.Y = 0 Then
                            '***SE AS DECLIVIDADES TREM SINAIS DIFERENTES
                            Select Case CoordTrianguloSel
                                Case 1
                                    If Decliv2abs < Decliv3abs Then
                                        CoordTri2 = TriPt2Z
                                        Cond_mesmaDecSinal = True
                                    Else
                                        CoordTri2 = TriPt3Z
                                        Cond_mesmaDecSinal = True
                                    End If
                                Case 2
                                    If Decliv1abs < Decliv3abs Then
                                        CoordTri2 = TriPt1Z
                                        Cond_mesmaDecSinal = True
                                    Else
                                        CoordTri2 = TriPt3Z
                                        Cond_mesmaDecSinal = True
                                    End If
                                Case 3
                                    If Decliv1abs < Decliv2abs Then
                                        CoordTri2 = TriPt1Z
                                        Cond_mesmaDecSinal = True
                                    Else
                                        CoordTri2 = TriPt2Z
                                        Cond_mesmaDecSinal = True
                                    End If
                            End Select

                        End If

                        ' On the first step the two passes split: pass 0 goes toward the best edge
                        ' point and pass 1 toward the second candidate, so the two paths diverge
                        ' from the pick.
                        If AuxPts = 0 Then
                            PontoIni = CoordTri
                            If contadordescidas = 1 Then PontoIni = CoordTri2
                        Else
                            'MENOR ANGULO PULANDO O VERTICE ANTERIOR
                            If Cond_mesmaDecSinal = True Then
                                ' After the first step, AnguloMenosFechado chooses between the two
                                ' candidates using the previous heading ang1 and the current
                                ' point.
                                PontoIni = Utils.AnguloMenosFechado(ang1, Pt_Ini, CoordTri, CoordTri2)
                            Else
                                PontoIni = CoordTri
                            End If
                        End If
                        'ÂNGULO PARA TILT NOVAMENTE
                        angrad = System.Math.Atan2(PontoIni.Y - Pt_Ini.Y, PontoIni.X - Pt_Ini.X)
                        ' The heading to the chosen point is kept for the probe below and becomes
                        ' ang1. A chosen point at the exact origin ends this pass.
                        If PontoIni.X = 0 And PontoIni.Y = 0 And PontoIni.Z = 0 Then
                            Exit While
                        End If

                        ' A point already in this pass's collection ends the pass, so the walk
                        ' cannot loop between the same points.
                        If contadordescidas = 0 Then
                            If Vertices.Contains(PontoIni) = True Then
                                Exit While
                            Else
                                Vertices.Add(PontoIni)
                            End If
                        Else
                            If Pontos.Contains(PontoIni) = True Then
                                Exit While
                            Else
                                Pontos.Add(PontoIni)
                            End If
                        End If

                        '***VALIDA TIN SE O PONTO ESTÁ DENTRO DA SELEÇÃO
                        Dim pt_TinValida2d As Point2d = PolarPoints(New Point2d(PontoIni.X, PontoIni.Y), angrad, 0.1)

                        ' The probe lies 0.1 beyond the new point along the heading. The new point
                        ' sits on a triangle edge, so the probe picks the triangle the path enters
                        ' next, and a probe off the surface ends the pass.
                        Dim pt_TinValida = New Point2d(pt_TinValida2d.X, pt_TinValida2d.Y)

                        ' The chosen point becomes the origin for slopes and distances in the next
                        ' step; its Z is replaced from the surface at the top of the loop.
                        Pt_Ini = PontoIni

                        If taDentro(acTINSurf, pt_TinValida) Then

                            triangle = acTINSurf.FindTriangleAtXY(pt_TinValida.X, pt_TinValida.Y)
                            AuxPts += 1
                            ' More than 1000 steps ends the pass, which bounds the work on large
                            ' or flat surfaces.
                            If AuxPts > 1000 Then
                                Exit While
                            End If
                            ang1 = angrad
                        Else
                            Exit While
                        End If

                    End While

                    ' Leaving the inner loop by any exit moves on to the next pass, and after pass
                    ' 1 the pick is finished.
                    contadordescidas += 1
                End While
                ' Nothing on the surface is changed; committing only ends the transaction before
                ' drawing starts.
                T.Commit()

            Catch ex As System.Exception
                ' Any exception, including one from the prompts, aborts the transaction and leaves
                ' the outer loop, as a cancelled point prompt does, and the paths of this pick are
                ' not drawn.
                com.WriteMessage(ex.Message)
                T.Abort()
                Exit While
            End Try
            ' The first path is drawn only if it has at least one point beyond the pick. Its
            ' vertices are projected to XY and the polyline keeps its default elevation.
            If Vertices.Count > 1 Then
                Using acTrans As Transaction = db.TransactionManager.StartTransaction()
                    Dim bt As BlockTable = DirectCast(acTrans.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                    Dim btr As BlockTableRecord = DirectCast(acTrans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                    Try
                        Using ACLWPline As New Polyline
                            For i As Integer = 0 To Vertices.Count - 1 Step 1
                                ACLWPline.AddVertexAt(i, New Point2d(Vertices(i).X, Vertices(i).Y), 0, 0, 0)
                            Next
                            btr.AppendEntity(ACLWPline)
                            acTrans.AddNewlyCreatedDBObject(ACLWPline, True)
                        End Using
                        acTrans.Commit()
                    Catch ex As System.Exception
                        com.WriteMessage(ex.Message)
                        acTrans.Abort()
                    End Try
                End Using
            End If
            ' The second path is drawn the same way but in its own transaction, so a failure here
            ' does not undo the first polyline.
            If Pontos.Count > 1 Then
                Using acTrans As Transaction = db.TransactionManager.StartTransaction()
                    Dim bt As BlockTable = DirectCast(acTrans.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                    Dim btr As BlockTableRecord = DirectCast(acTrans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                    Try
                        Using ACLWPline As New Polyline
                            For i As Integer = 0 To Pontos.Count - 1 Step 1
                                ACLWPline.AddVertexAt(i, New Point2d(Pontos(i).X, Pontos(i).Y), 0, 0, 0)
                            Next
                            btr.AppendEntity(ACLWPline)
                            acTrans.AddNewlyCreatedDBObject(ACLWPline, True)
                        End Using
                        acTrans.Commit()
                    Catch ex As System.Exception
                        com.WriteMessage(ex.Message)
                        acTrans.Abort()
                    End Try
                End Using
            End If
        End While
    End Sub

#End Region

End Class
