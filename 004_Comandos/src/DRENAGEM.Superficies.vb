' Adds Civil 3D commands that read, mark or restyle the drawing's surfaces, working together only
' through the active document and its database. Each command starts an outer transaction before
' prompting. It disposes of that transaction on a cancelled prompt, aborts it on a caught
' exception, and commits it otherwise. Work done in nested transactions becomes permanent only
' when that outer transaction commits. LLAT and CMED both read the first id from GetSurfaceIds, so
' the document's surface order decides which surface they sample. CMED hands its results to a Lisp
' routine through a text file.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD

Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports AGK_Translation_Loader


Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Lets the user pick a Civil 3D surface and returns its id. A cancelled or failed pick returns
    ''' ObjectId.Null, so callers must test for that before opening the object.
    ''' </summary>
    Public Shared Function promptForSurface() As ObjectId

        Dim doc As Document = AcadApp.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim res As ObjectId

        Dim opt As PromptEntityOptions

        opt = New PromptEntityOptions(vbLf & I18n.TXT("@cmd_string61"))
        opt.SetRejectMessage(vbLf & I18n.TXT("@cmd_string62"))
        ' False makes the filter inexact, so any class derived from Surface is accepted. Other
        ' entities show the reject message and the prompt repeats.
        opt.AddAllowedClass(GetType(Autodesk.Civil.DatabaseServices.Surface), False)

        Dim res1 As PromptEntityResult = ed.GetEntity(opt)

        If res1.Status = PromptStatus.OK Then
            res = res1.ObjectId
        Else
            Return ObjectId.Null
        End If

        Return res

    End Function

    ''' <summary>
    ''' Insere linhas de limite de qualidade topográfico, onde entre as linhas, a altura não pode ultrapassar os limítes percentuais estabelecidos.
    ''' </summary>
    <CommandMethod("LLAT")> _
    Public Shared Sub LimiteLat()
        Dim CivilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim civel As Document = AcadApp.DocumentManager.MdiActiveDocument
        ' surfId.GetObject below opens the surface through this top transaction, so it must stay
        ' open until the end of the command.
        Dim acTrans As Transaction = AcadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()


        Dim ed As Editor = civel.Editor
        Dim myCol As New Point3dCollection

        Dim db As Database = civel.Database
        Dim surfIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds

        ' With no surface in the drawing, the command only shows a message and commits the
        ' unchanged transaction.
        If surfIds.Count > 0 Then
            Try
                ' Slope limit in percent that each segment's cross slope is compared with. Zero
                ' and negatives are refused, and the default is 2.
                Dim pdr As New PromptDoubleOptions(I18n.TXT("@cmd_string63"))
                pdr.AllowZero = False
                pdr.AllowNegative = False
                pdr.AllowZero = False
                pdr.DefaultValue = 2
                Dim prd As PromptDoubleResult = ed.GetDouble(pdr)
                If prd.Status <> PromptStatus.OK Then
                    acTrans.Dispose()
                    Exit Sub
                End If

                ' This distance serves twice: as the offset used to place the two sample points
                ' across each segment, and as the constant width of the red marker polylines.
                Dim pdr2 As New PromptDistanceOptions(vbCrLf & I18n.TXT("@cmd_string60"))
                pdr2.AllowNegative = False
                pdr2.AllowNone = False
                pdr2.AllowZero = False
                pdr2.AllowArbitraryInput = True
                Dim prd2 As PromptDoubleResult = ed.GetDistance(pdr2)
                If prd2.Status <> PromptStatus.OK Then
                    acTrans.Dispose()
                    Exit Sub
                End If
                Dim novoLimSeg As Double = prd2.Value

                ' Only the first surface is sampled. If it is not a TinSurface, the implicit cast
                ' fails and the outer catch reports the error and aborts.
                Dim surfId As ObjectId = surfIds(0)
                Dim tinSurf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim promptEntity As PromptSelectionResult
                Dim promptOpt As New PromptSelectionOptions()
                promptEntity = ed.GetSelection(promptOpt)
                If promptEntity.Status <> PromptStatus.OK Then
                    acTrans.Dispose()
                    Exit Sub
                End If
                ' acTrans1 is nested in acTrans. If an exception reaches the outer catch, acTrans
                ' is aborted and the markers drawn so far are discarded.
                Using acTrans1 As Transaction = db.TransactionManager.StartTransaction
                    Dim selSet As New ObjectIdCollection(promptEntity.Value.GetObjectIds)
                    For Each id As ObjectId In selSet
                        Dim objId As ObjectId = id
                        ' Only lightweight polylines are examined; any other selected object is
                        ' skipped without a message.
                        If objId.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim poly As Polyline = TryCast(acTrans1.GetObject(objId, OpenMode.ForWrite), Polyline)

                            If Not poly Is Nothing Then
                                Dim NumPts As Integer, c As Integer
                                NumPts = poly.NumberOfVertices
                                c = 0
                                ' Nothing gives antPt the default point (0,0,0), so the test below
                                ' skips the first vertex, which only seeds the previous point.
                                ' Each later vertex closes a segment with the vertex before it, so
                                ' a closed polyline's closing segment is not tested.
                                Dim antPt As Point3d = Nothing
                                Dim atPt As Point2d
                                Dim antelavPT, elavPt, antElav As Double
                                While c < NumPts
                                    atPt = poly.GetPoint2dAt(c)
                                    If antPt <> Nothing Then
                                        Dim meioSeg As New Point2d((antPt.X + atPt.X) / 2, (antPt.Y + atPt.Y) / 2)
                                        ' Direction from the current vertex back to the previous
                                        ' one. Subtracting and adding 90 degrees, converted to
                                        ' radians, gives the two directions perpendicular to the
                                        ' segment.
                                        Dim norma As Double = atPt.GetVectorTo(New Point2d(antPt.X, antPt.Y)).Angle
                                        Dim ptNorm1 As Point2d = PolarPoints(meioSeg, norma - 90 * Math.PI / 180, novoLimSeg)
                                        Dim ptNorm2 As Point2d = PolarPoints(meioSeg, norma + 90 * Math.PI / 180, novoLimSeg)
                                        ' Horizontal distance between the two sample points, used
                                        ' as the run of the cross slope.
                                        Dim distNorm As Double = Math.Sqrt(Math.Pow(ptNorm1.X - ptNorm2.X, 2) + Math.Pow(ptNorm1.Y - ptNorm2.Y, 2))

                                        Dim dist As Double = Math.Sqrt(Math.Pow(antPt.X - atPt.X, 2) + Math.Pow(antPt.Y - atPt.Y, 2))

                                        ' FindElevationAtXY throws for a point off the surface.
                                        ' Both elevations then become 0, the slope becomes 0, and
                                        ' no marker is drawn for that segment.
                                        Try
                                            elavPt = tinSurf.FindElevationAtXY(ptNorm1.X, ptNorm1.Y)
                                            antelavPT = tinSurf.FindElevationAtXY(ptNorm2.X, ptNorm2.Y)
                                        Catch
                                            elavPt = 0.0
                                            antelavPT = 0.0
                                        End Try


                                        ' Cross slope in percent. For example, elevations 101.5
                                        ' and 100.0 with distNorm 50 give 1.5 / 50 * 100 = 3,
                                        ' which exceeds the default limit of 2 and produces a
                                        ' marker.
                                        Dim perc As Double = Math.Abs(((Math.Abs(elavPt - antelavPT) / distNorm) * 100))
                                        If Math.Abs(perc) > prd.Value Then

                                            ' Each marker is added in its own nested transaction,
                                            ' committed at once inside acTrans1.
                                            Using acTrans2 As Transaction = db.TransactionManager.StartTransaction
                                                Dim acBlkTbl As BlockTable = acTrans2.GetObject(db.BlockTableId, OpenMode.ForRead)
                                                Dim acBlkTblRec As BlockTableRecord = acTrans2.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), _
                                                                                                        OpenMode.ForWrite)

                                                ' The marker copies the tested segment in red (ACI
                                                ' 1), with both start and end width equal to the
                                                ' entered distance. Inserting both vertices at index
                                                ' 0 reverses their order but draws the same segment.
                                                Dim seg As New Polyline()
                                                seg.AddVertexAt(0, New Point2d(antPt.X, antPt.Y), 0, novoLimSeg, novoLimSeg)
                                                seg.AddVertexAt(0, New Point2d(atPt.X, atPt.Y), 0, novoLimSeg, novoLimSeg)
                                                seg.Color = Color.FromColorIndex(ColorMethod.ByAci, 1)
                                                acBlkTblRec.AppendEntity(seg)
                                                acTrans2.AddNewlyCreatedDBObject(seg, True)
                                                acTrans2.Commit()
                                            End Using

                                        End If

                                    End If
                                    ' antElav is never assigned, so the stored Z stays 0. Only X
                                    ' and Y of antPt are read.
                                    antPt = New Point3d(atPt.X, atPt.Y, antElav)
                                    c += 1
                                End While

                            End If
                        End If
                    Next


                    acTrans1.Commit()
                End Using

            Catch ex As System.Exception
                ed.WriteMessage(ex.Message)
                acTrans.Abort()
                Exit Sub

            End Try

            acTrans.Commit()

        Else
            MsgBox(I18n.TXT("@cmd_string55"))

            acTrans.Commit()
        End If

    End Sub

    ''' <summary>
    ''' Gera arquivo de cotas médias por polígono para uso na linha de comando.
    ''' </summary>
    <CommandMethod("CMED")>
    Public Shared Sub cotaMediaReal()
        Dim CivilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim civel As Document = AcadApp.DocumentManager.MdiActiveDocument
        Dim acTrans As Transaction = AcadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()

        Dim ed As Editor = civel.Editor
        Dim myCol As New Point3dCollection

        Dim db As Database = civel.Database
        Dim surfIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds

        If surfIds.Count > 0 Then
            Try

                ' As in LLAT, only the first surface is sampled, and it must be a TinSurface.
                Dim surfId As ObjectId = surfIds(0)
                Dim tinSurf As TinSurface = surfId.GetObject(OpenMode.ForWrite)

                Dim promptEntity As PromptSelectionResult
                Dim promptOpt As New PromptSelectionOptions()
                promptEntity = ed.GetSelection(promptOpt)
                If promptEntity.Status <> PromptStatus.OK Then
                    acTrans.Dispose()
                    Exit Sub
                End If
                ' The path is fixed. The file is overwritten on each run because append is False,
                ' and it is written in the system's default ANSI code page.
                Dim noteString As String = "c:\teltano\agrocad\data\cmed.txt"
                Dim txtwrite As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(noteString, False, System.Text.Encoding.Default)


                Using acTrans1 As Transaction = db.TransactionManager.StartTransaction
                    Dim selSet As New ObjectIdCollection(promptEntity.Value.GetObjectIds)
                    For Each id As ObjectId In selSet
                        Dim objId As ObjectId = id
                        ' Each lightweight polyline in the selection produces at most one output
                        ' line.
                        If objId.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim poly As Polyline = TryCast(acTrans1.GetObject(objId, OpenMode.ForWrite), Polyline)

                            If Not poly Is Nothing Then
                                Dim NumPts As Integer, c As Integer
                                NumPts = poly.NumberOfVertices
                                c = 0


                                Dim atPt As Point2d
                                ' elavm counts only vertices whose elevation was found, so
                                ' vertices off the surface are left out of both the sum and the
                                ' divisor.
                                Dim elav, elavm, somaElav As Double
                                somaElav = 0
                                elavm = 0

                                Try
                                    While c < NumPts
                                        atPt = poly.GetPoint2dAt(c)
                                        Try
                                            elav = tinSurf.FindElevationAtXY(atPt.X, atPt.Y)
                                            somaElav += elav
                                            elavm += 1
                                        Catch
                                            elav = 0.0
                                        End Try
                                        c += 1
                                    End While

                                    ' Average of the sampled vertex elevations: vertices at 100,
                                    ' 102 and 104 give 102. If no vertex lies on the surface, 0 /
                                    ' 0 in Double yields NaN rather than an exception, and NaN is
                                    ' written.
                                    Dim media As Double = somaElav / elavm

                                    ' The reported position is a vertex near the middle of the
                                    ' vertex list, not a centroid. Math.Round uses banker's
                                    ' rounding, so 5 vertices give index 2 (2.5 rounds to 2) and 7
                                    ' give index 4 (3.5 rounds to 4).
                                    Dim atPt1 As Point2d = poly.GetPoint2dAt(Math.Round(NumPts / 2))


                                    ' Record format X;Y;average, with each number turned into text
                                    ' using the current culture's formatting.
                                    txtwrite.WriteLine(atPt1.X & ";" & atPt1.Y & ";" & media)

                                Catch ex As Runtime.Exception
                                    ' A failure here affects only the current polyline, and the
                                    ' loop moves on to the next one.
                                    ed.WriteMessage(ex.Message)
                                End Try
                            End If
                        End If
                    Next


                    ' The Lisp expression is only queued and runs after this command returns. On
                    ' the normal path, txtwrite has been closed by then, so the routine sees the
                    ' finished file.
                    AcadApp.DocumentManager.MdiActiveDocument.SendStringToExecute("(i_cmed) ", False, True, False)

                    acTrans1.Commit()
                End Using
                txtwrite.Close()

            Catch ex As System.Exception
                ed.WriteMessage(ex.Message)
                acTrans.Abort()
                Exit Sub

            End Try

            acTrans.Commit()

        Else
            MsgBox(I18n.TXT("@cmd_string55"))

            acTrans.Commit()
        End If

    End Sub

    ''' <summary>
    ''' Habilita estilo de superfície para exibição no projeto.
    ''' </summary>
    <CommandMethod("SELLAVO_ISOLASUP")>
    Public Shared Sub IsolaSupName()

        Dim cDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim civel As Document = AcadApp.DocumentManager.MdiActiveDocument
        Dim acTrans As Transaction = AcadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()


        Dim ed As Editor = civel.Editor
        Dim myCol As New Point3dCollection
        Dim db As Database = civel.Database

        Try
            ' Spaces are allowed so that surface names containing blanks can be typed.
            Dim pso As New PromptStringOptions(vbLf + "Nome da Superfície: ")
            pso.AllowSpaces = True
            Dim pr As PromptResult = civel.Editor.GetString(pso)
            If pr.Status <> PromptStatus.OK Then
                acTrans.Dispose()
                Exit Sub
            End If
            Dim surfIds As ObjectIdCollection = cDoc.GetSurfaceIds


            ' Every surface gets a style. The surface whose name matches the trimmed, upper-cased
            ' entry gets the style named by that upper-cased entry, and all others get the style
            ' named HIDDEN. For example, entering " terreno " matches a surface named "Terreno"
            ' and assigns style "TERRENO".
            For Each surfid In surfIds
                Try
                    ' The surface is first handled as a TinSurface. If the cast or any later step
                    ' throws, the same steps are repeated treating it as a TinVolumeSurface.
                    Try
                        Dim surf As TinSurface = surfid.GetObject(OpenMode.ForWrite)
                        surf.GetGeneralProperties()

                        If pr.StringResult.ToUpper.Trim = surf.Name.ToUpper.Trim Then
                            Dim tse As ObjectId = cDoc.Styles.SurfaceStyles.Item(pr.StringResult.ToUpper.Trim)
                            surf.StyleId = tse
                        Else
                            Dim tse As ObjectId = cDoc.Styles.SurfaceStyles.Item("HIDDEN")
                            surf.StyleId = tse
                        End If
                    Catch ex As System.Exception
                        Dim surf As TinVolumeSurface = surfid.GetObject(OpenMode.ForWrite)
                        surf.GetGeneralProperties()

                        If pr.StringResult.ToUpper.Trim = surf.Name.ToUpper.Trim Then
                            Dim tse As ObjectId = cDoc.Styles.SurfaceStyles.Item(pr.StringResult.ToUpper.Trim)
                            surf.StyleId = tse
                        Else
                            Dim tse As ObjectId = cDoc.Styles.SurfaceStyles.Item("HIDDEN")
                            surf.StyleId = tse
                        End If

                    End Try
                Catch ex As System.Exception
                    ' Reached when both attempts throw. The error is printed and the loop
                    ' continues with the next surface.
                    ed.WriteMessage(ex.Message)
                End Try

            Next

            ' Style changes were made through the top transaction acTrans and are kept only by
            ' this commit.
            acTrans.Commit()

        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)

            acTrans.Abort()

        End Try
    End Sub


    ''' <summary>
    ''' Places a spot elevation label at a picked point on a picked TIN surface and prints the new
    ''' label's style name.
    ''' </summary>
    <CommandMethod("SELLAVO_LABEL")>
    Public Shared Sub InsereLabel()

        Dim CivilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim civel As Document = AcadApp.DocumentManager.MdiActiveDocument
        Dim acTrans As Transaction = AcadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()


        Dim ed As Editor = civel.Editor
        Dim myCol As New Point3dCollection

        Try

            Dim opEnt As New PromptEntityOptions(vbLf & "Select a Tin Surface: ")
            opEnt.SetRejectMessage(vbLf & "Only Tin Surface is allowed")
            ' True makes the filter exact, so only TinSurface itself is accepted, not classes
            ' derived from it.
            opEnt.AddAllowedClass(GetType(TinSurface), True)
            Dim resEnt As PromptEntityResult = ed.GetEntity(opEnt)
            If resEnt.Status <> PromptStatus.OK Then
                acTrans.Dispose()
                Exit Sub
            End If

            Dim surfId As ObjectId = resEnt.ObjectId

            Dim opPt As New PromptPointOptions(vbLf & "Select a Point to Add Spot Elevation Label: ")
            Dim resPt As PromptPointResult = ed.GetPoint(opPt)
            If resPt.Status <> PromptStatus.OK Then
                acTrans.Dispose()
                Exit Sub
            End If

            Dim x As Double = resPt.Value.X
            Dim y As Double = resPt.Value.Y
            Dim p2 As New Point2d(x, y)
            ' acTran is nested in acTrans, and the label is created and read through it. If
            ' creation fails, only acTran is aborted and the error is printed. acTrans is still
            ' committed, so the command ends normally.
            Dim acTran As Transaction = AcadApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim lblId As ObjectId = SurfaceElevationLabel.Create(surfId, p2)
                Dim lbl As SurfaceElevationLabel = lblId.GetObject(OpenMode.ForRead)
                ed.WriteMessage(vbLf & "Surface Spot Elevation Label created and Style Name is :" + lbl.StyleName.ToString())
                acTran.Commit()
            Catch ex As Runtime.Exception
                ed.WriteMessage(ex.Message)
                acTran.Abort()
            End Try

            acTrans.Commit()

        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)
            acTrans.Abort()

        End Try
    End Sub


End Class
