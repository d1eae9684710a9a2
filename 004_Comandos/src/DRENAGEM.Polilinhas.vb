' Commands and helpers for Civil 3D drawings that act on lightweight polylines, shared by the
' DRENAGEM form. Pan and colorir find a polyline from a hexadecimal handle string. Pan also
' recentres the view on it and moves the highlight there, using the shared olwpId to unhighlight
' the previous one. welvedex adds extra vertices to long segments, and dvpdnt rebuilds polylines
' in pieces with a set maximum vertex count. Both create the pieces through faz_poly, which opens
' its own transaction nested inside the caller's, and then erase the source polyline. dmpoly sets
' each selected polyline's elevation to the mean surface elevation at its vertices.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports DORLATIA_Translation_Loader

Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Id of the polyline Pan last showed, kept between calls so the next call can unhighlight it;
    ''' it stays Null until Pan first finds a polyline.
    ''' </summary>
    Private Shared olwpId As ObjectId = ObjectId.Null

    Public Shared Sub Pan(ByVal hanstr As String)

        ' The handle text is read as hexadecimal, so "1A3" becomes 419; text that is not hex
        ' throws here, outside the Try.
        Dim han As New Autodesk.AutoCAD.DatabaseServices.Handle(Convert.ToInt64(hanstr, 16))
        '-------------Define documento----------
        Dim docPoly As Document = Application.DocumentManager.MdiActiveDocument
        Dim idPoly As ObjectId
        idPoly = docPoly.Database.GetObjectId(False, han, 0)
        '----------------------------------------
        Using pol As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument _
           .Database.TransactionManager.StartTransaction()
            Try
                ' Anything that is not a Polyline casts to Nothing, so the block below is skipped
                ' and the empty transaction is still committed.
                Dim olwp1 As Polyline = TryCast(pol.GetObject(idPoly, OpenMode.ForWrite), Polyline)
                If olwp1 IsNot Nothing Then
                    Dim centrovert = olwp1.NumberOfVertices
                    ' centrovert / 2 is floating-point division, and VB rounds the result to the
                    ' nearest even integer for the index: 5 vertices gives 2.5 and vertex 2, 7
                    ' vertices gives 3.5 and vertex 4.
                    Dim pos As Point2d = olwp1.GetPoint2dAt(centrovert / 2)
                    Dim curview As ViewTableRecord = docPoly.Editor.GetCurrentView()
                    ' The view's centre point is in display coordinates, so this matrix maps
                    ' display space to world space from the view direction, target and twist; its
                    ' inverse at 35 turns the world vertex into a display point.
                    Dim UCS2WCS As Matrix3d = Matrix3d.PlaneToWorld(curview.ViewDirection)
                    UCS2WCS = Matrix3d.Displacement(curview.Target - Point3d.Origin) * UCS2WCS
                    UCS2WCS = Matrix3d.Rotation(-curview.ViewTwist, curview.ViewDirection, curview.Target) * UCS2WCS
                    Dim center As Point3d = New Point3d(pos.X, pos.Y, 0).TransformBy(UCS2WCS.Inverse())
                    ' Only the centre changes and the view size is kept, so the zoom level stays
                    ' the same.
                    If STATS.zoomLinha = True Then
                        curview.CenterPoint = New Point2d(center.X, center.Y)
                        docPoly.Editor.SetCurrentView(curview)
                    End If
                    ' The erased check stops the code from opening a polyline that was deleted
                    ' since the last call.
                    If Not olwpId.IsNull AndAlso Not olwpId.IsErased Then
                        Dim olwpAnt As Entity = TryCast(pol.GetObject(olwpId, OpenMode.ForRead), Entity)
                        If olwpAnt IsNot Nothing Then
                            olwpAnt.Unhighlight()
                        End If
                    End If
                    ' olwpId is updated below even when highlighting is off, so the next call
                    ' unhighlights this polyline either way.
                    If STATS.selLinha = True Then
                        olwp1.Highlight()
                    End If
                    olwp = olwp1
                    olwpId = olwp1.ObjectId
                End If
                pol.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                pol.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Highlights the polyline with the given hex handle, without unhighlighting any other entity
    ''' and without recording it in olwpId the way Pan does.
    ''' </summary>
    Public Shared Sub colorir(ByVal hanstr As String)

        Dim han As New Autodesk.AutoCAD.DatabaseServices.Handle(Convert.ToInt64(hanstr, 16))
        '-------------Define documento----------
        Dim idPoly As ObjectId
        idPoly = Application.DocumentManager.MdiActiveDocument.Database.GetObjectId(False, han, 0)
        '----------------------------------------
        Using pol As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument _
           .Database.TransactionManager.StartTransaction()
            Try
                Dim olwp As Polyline = TryCast(pol.GetObject(idPoly, OpenMode.ForWrite), Polyline)
                olwp.Highlight()
                pol.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                pol.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Command that adds vertices to every selected segment that is at least as long as a
    ''' user-given distance, redraws each polyline as new polylines on the same layer, and erases
    ''' the original.
    ''' </summary>
    <CommandMethod("WELVEDEX")> _
    Public Shared Sub welvedex()
        ' get the current document and database, and start a transaction


        Dim doc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start a transaction
        Dim ed As Editor = acDoc.Editor


        Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument _
   .Database.TransactionManager.StartTransaction()
            Try

                '******************************************************
                Dim collpts As New Point3dCollection
                Dim meucivil As CivilDocument = CivilApplication.ActiveDocument
                ' Select Entities
                Dim acSsPrompt As PromptSelectionOptions
                acSsPrompt = New PromptSelectionOptions()
                acSsPrompt.MessageForAdding = I18n.TXT("@cmd_string57") + " "
                acSsPrompt.RejectObjectsFromNonCurrentSpace = True
                Dim acSsPrompt1 As PromptSelectionResult = ed.GetSelection(acSsPrompt)
                ' Leaving the Using block here disposes the transaction that was never committed,
                ' which aborts it.
                If acSsPrompt1.Status <> PromptStatus.OK Then Exit Sub


                ' The reply must be a positive distance; it becomes compr, the minimum length of a
                ' segment that gets extra vertices.
                Dim pDo As New PromptDistanceOptions(vbCrLf + "Alterar trechos maiores que: ")
                pDo.AllowNegative = False
                pDo.AllowNone = False
                pDo.AllowZero = False
                pDo.AllowArbitraryInput = True
                Dim pR As PromptDoubleResult = ed.GetDistance(pDo)
                If pR.Status <> PromptStatus.OK Then Exit Sub

                Dim compr As Double = pR.Value
                Dim limite As Double = pR.Value / 5

                Dim ObjIdCol As New ObjectIdCollection(acSsPrompt1.Value.GetObjectIds)

                For Each id As ObjectId In ObjIdCol

                    Dim lw As Polyline
                    Dim objid As ObjectId = id
                    Dim lstpoints As New List(Of Point3d)
                    ' The class name is checked before opening, so other entity types in the
                    ' selection are skipped without being opened.
                    If objid.ObjectClass.Name.Equals("AcDbPolyline") = True Then
                        lw = TryCast(acTrans.GetObject(objid, OpenMode.ForWrite), Polyline)


                        If lw IsNot Nothing Then


                            ' Get the last Vertex Number from the Polyline
                            Dim numVerts As Integer = lw.NumberOfVertices


                            ' prevPt is read only when i > 0, by which time the previous pass has
                            ' set it.
                            Dim prevPt As Point2d = Nothing
                            For i As Integer = 0 To numVerts - 1
                                Dim nextPoint = lw.GetPoint2dAt(i)
                                If i > 0 Then
                                    ' The angle goes to degrees and straight back to radians, so
                                    ' PolarPoints gets radians; comp is the segment length.
                                    Dim direcao_seg = Math.Atan2(nextPoint.Y - prevPt.Y, nextPoint.X - prevPt.X) * 180 / Math.PI
                                    Dim comp = Math.Sqrt(Math.Pow(Math.Abs(nextPoint.X - prevPt.X), 2) + Math.Pow(Math.Abs(nextPoint.Y - prevPt.Y), 2))
                                    direcao_seg = (direcao_seg / 180 * Math.PI)
                                    ' Seven points are added between the two vertices, in order
                                    ' along the segment. For (0,0) to (300,0) with compr 100, they
                                    ' fall at x = 10, 10.34, 10.71, the midpoint 150, then 289.29,
                                    ' 289.66 and 290, because comp/28 is farther from the end
                                    ' vertex than comp/30.
                                    If comp >= compr Then
                                        lstpoints.Add(New Point3d(PolarPoints(prevPt, direcao_seg, comp / 30).X, PolarPoints(prevPt, direcao_seg, comp / 30).Y, 0.0))
                                        lstpoints.Add(New Point3d(PolarPoints(prevPt, direcao_seg, comp / 29).X, PolarPoints(prevPt, direcao_seg, comp / 29).Y, 0.0))
                                        lstpoints.Add(New Point3d(PolarPoints(prevPt, direcao_seg, comp / 28).X, PolarPoints(prevPt, direcao_seg, comp / 28).Y, 0.0))
                                        lstpoints.Add(New Point3d((prevPt.X + nextPoint.X) / 2, (prevPt.Y + nextPoint.Y) / 2, 0.0))
                                        lstpoints.Add(New Point3d(PolarPoints(nextPoint, direcao_seg + Math.PI, comp / 28).X, PolarPoints(nextPoint, direcao_seg + Math.PI, comp / 28).Y, 0.0))
                                        lstpoints.Add(New Point3d(PolarPoints(nextPoint, direcao_seg + Math.PI, comp / 29).X, PolarPoints(nextPoint, direcao_seg + Math.PI, comp / 29).Y, 0.0))
                                        lstpoints.Add(New Point3d(PolarPoints(nextPoint, direcao_seg + Math.PI, comp / 30).X, PolarPoints(nextPoint, direcao_seg + Math.PI, comp / 30).Y, 0.0))

                                    End If
                                End If
                                ' Each original vertex is added after the points inserted before
                                ' it, so the list follows the polyline's vertex order.
                                lstpoints.Add(New Point3d(nextPoint.X, nextPoint.Y, 0.0))
                                prevPt = nextPoint
                            Next

                            Dim lstponto As New List(Of Point3d)
                            For Each dp As Point3d In lstpoints

                                ' Points are grouped into polylines of at most 2000 vertices. When
                                ' a group is full, it is drawn and the next group starts with its
                                ' last point, so the pieces join. With 2005 points, the pieces
                                ' have 2000 and 6 vertices and share point 1999.
                                If lstponto.Count < 2000 Then
                                    lstponto.Add(dp)
                                Else
                                    faz_poly(lstponto, lw.Layer)
                                    Dim LastdP As Point3d = lstponto.Last
                                    lstponto.Clear()
                                    lstponto.Add(LastdP)
                                    lstponto.Add(dp)
                                End If

                            Next
                            ' A group needs two points to form a segment; a source with only one
                            ' vertex produces no new polyline.
                            If lstponto.Count > 1 Then
                                faz_poly(lstponto, lw.Layer)
                            End If

                            ' The source is erased in the outer transaction, so it and the pieces
                            ' that faz_poly committed in its nested transactions stay or are
                            ' undone together.
                            lw.Erase()
                        End If
                    End If

                Next


                acTrans.Commit()

            Catch ex As System.Exception
                ' Any failure prints its message and aborts, which also undoes the pieces that
                ' nested transactions already committed.
                ed.WriteMessage(ex.Message)
                acTrans.Abort()

            End Try


        End Using

    End Sub

    ''' <summary>
    ''' Splits each selected polyline into consecutive polylines of at most a user-given number of
    ''' vertices, with no densifying, and then erases the source.
    ''' </summary>
    Public Shared Sub dvpdnt()
        ' get the current document and database, and start a transaction


        Dim doc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start a transaction
        Dim ed As Editor = acDoc.Editor


        Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument _
   .Database.TransactionManager.StartTransaction()
            Try

                '******************************************************
                Dim collpts As New Point3dCollection
                Dim meucivil As CivilDocument = CivilApplication.ActiveDocument
                ' Select Entities
                Dim acSsPrompt As PromptSelectionOptions
                acSsPrompt = New PromptSelectionOptions()
                acSsPrompt.MessageForAdding = I18n.TXT("@cmd_string57") + " "
                acSsPrompt.RejectObjectsFromNonCurrentSpace = True
                Dim acSsPrompt1 As PromptSelectionResult = ed.GetSelection(acSsPrompt)
                If acSsPrompt1.Status <> PromptStatus.OK Then Exit Sub


                ' Zero and negative values are refused, so maxvert is at least 1 when the prompt
                ' succeeds.
                Dim pIo As New PromptIntegerOptions(vbCrLf + "Maximum Nr Vertices: ")
                pIo.AllowNegative = False
                pIo.AllowNone = False
                pIo.AllowZero = False
                pIo.AllowArbitraryInput = True
                Dim pR As PromptIntegerResult = ed.GetInteger(pIo)

                Dim maxvert As Integer = pR.Value

                Dim ObjIdCol As New ObjectIdCollection(acSsPrompt1.Value.GetObjectIds)

                For Each id As ObjectId In ObjIdCol

                    Dim lw As Polyline
                    Dim objid As ObjectId = id
                    Dim lstpoints As New List(Of Point3d)
                    If objid.ObjectClass.Name.Equals("AcDbPolyline") = True Then
                        lw = TryCast(acTrans.GetObject(objid, OpenMode.ForWrite), Polyline)
                        If lw IsNot Nothing Then


                            ' Get the last Vertex Number from the Polyline
                            Dim numVerts As Integer = lw.NumberOfVertices

                            Dim dp As Point3d
                            For i As Integer = 0 To numVerts - 1
                                Dim nextPoint = lw.GetPoint2dAt(i)
                                ' Only X and Y of each vertex are kept; Z is set to 0.
                                lstpoints.Add(New Point3d(nextPoint.X, nextPoint.Y, 0.0))

                            Next

                            Dim lstponto As New List(Of Point3d)

                            For Each dp In lstpoints

                                ' With maxvert 3 and vertices A to E, the result is polyline ABC,
                                ' then CDE, because each new group restarts from the last point of
                                ' the one just drawn.
                                If lstponto.Count < maxvert Then
                                    lstponto.Add(dp)
                                Else
                                    faz_poly(lstponto, lw.Layer)
                                    Dim LastdP As Point3d = lstponto.Last
                                    lstponto.Clear()
                                    lstponto.Add(LastdP)
                                    lstponto.Add(dp)
                                End If

                            Next
                            If lstponto.Count > 1 Then
                                faz_poly(lstponto, lw.Layer)
                            End If

                            lw.Erase()
                        End If
                    End If

                Next


                acTrans.Commit()

            Catch ex As System.Exception
                ed.WriteMessage(ex.Message)
                acTrans.Abort()

            End Try


        End Using

    End Sub

    ''' <summary>
    ''' Draws an open polyline through the points in model space of the active drawing, using its
    ''' own transaction; when called inside another transaction on the same database, this one nests
    ''' and is only final when the outer one commits.
    ''' </summary>
    Public Shared Sub faz_poly(ByVal LPTS As List(Of Point3d), ByVal LAYER As String)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        ' Start a transaction
        Using acTrans As Transaction = db.TransactionManager.StartTransaction

            ' Open the Block table for read, and the Model Space Block table record for write
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' Create a polyline
            Dim acPoly As New Polyline
            ' Database defaults are applied first so that setting the layer afterwards replaces
            ' the default layer; the layer name must already exist in the drawing.
            acPoly.SetDatabaseDefaults()
            acPoly.Layer = LAYER

            ' Add the new object to Model Space and the transaction
            Dim numero As Integer = 0
            For Each dps As Point3d In LPTS
                ' Each vertex is appended at the next index with bulge and widths 0, so every
                ' segment is straight and has no width, and Z is dropped.
                acPoly.AddVertexAt(numero, New Point2d(dps.X, dps.Y), 0, 0, 0)
                numero = numero + 1
            Next

            acBlkTblRec.AppendEntity(acPoly)
            acTrans.AddNewlyCreatedDBObject(acPoly, True)

            ' Save and dispose
            acTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Same as faz_poly, but the polyline is closed, which adds a segment from the last point back
    ''' to the first.
    ''' </summary>
    Public Shared Sub faz_poly_fechada(ByVal LPTS As List(Of Point3d), ByVal LAYER As String)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database

        ' Start a transaction
        Using acTrans As Transaction = db.TransactionManager.StartTransaction

            ' Open the Block table for read, and the Model Space Block table record for write
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' Create a simple closed polyline
            Dim acPoly As New Polyline
            acPoly.SetDatabaseDefaults()
            acPoly.Layer = LAYER

            ' Add the new object to Model Space and the transaction
            Dim numero As Integer = 0
            For Each dps As Point3d In LPTS
                acPoly.AddVertexAt(numero, New Point2d(dps.X, dps.Y), 0, 0, 0)
                numero = numero + 1
            Next
            acPoly.Closed = True

            acBlkTblRec.AppendEntity(acPoly)
            acTrans.AddNewlyCreatedDBObject(acPoly, True)

            ' Save and dispose
            acTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Command that sets each selected lightweight polyline's elevation to the mean surface
    ''' elevation at its vertices, using the drawing's first surface.
    ''' </summary>
    <CommandMethod("DMPOLY")> _
    Public Shared Sub dmpoly()
        Dim doc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start a transaction
        Dim ed As Editor = acDoc.Editor


        Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument _
   .Database.TransactionManager.StartTransaction()
            Try

                '******************************************************
                Dim collpts As New Point3dCollection
                Dim meucivil As CivilDocument = CivilApplication.ActiveDocument
                ' Select Entities

                Dim sIDs As ObjectIdCollection = meucivil.GetSurfaceIds()

                If sIDs.Count > 0 Then 'verifica se existe alguma superfície no desenho

                    ' Only the first id returned is used, even when the drawing has several
                    ' surfaces.
                    Dim sID As ObjectId = sIDs.Item(0)
                    Dim sTin As TinSurface = sID.GetObject(OpenMode.ForWrite)

                    Dim acSsPrompt As PromptSelectionOptions
                    acSsPrompt = New PromptSelectionOptions()
                    acSsPrompt.MessageForAdding = I18n.TXT("@cmd_string57") + " "
                    acSsPrompt.RejectObjectsFromNonCurrentSpace = True
                    Dim acSsPrompt1 As PromptSelectionResult = ed.GetSelection(acSsPrompt)
                    If acSsPrompt1.Status <> PromptStatus.OK Then Exit Sub

                    Dim ObjIdCol As New ObjectIdCollection(acSsPrompt1.Value.GetObjectIds)

                    For Each id As ObjectId In ObjIdCol
                        Dim lw As Polyline
                        Dim objid As ObjectId = id

                        If objid.ObjectClass.Name.Equals("AcDbPolyline") = True Then
                            lw = TryCast(acTrans.GetObject(objid, OpenMode.ForWrite), Polyline)


                            If lw IsNot Nothing Then

                                Dim numVerts As Integer = lw.NumberOfVertices
                                Dim Jdx As Integer = 0

                                Dim dElev As Double = 0
                                Dim dZ As Double = 0
                                Dim numpts As Double = 0
                                Dim somaz As Double = 0
                                ' Vertices outside the surface make FindElevationAtXY throw; they
                                ' are skipped and left out of the mean. With elevations 10, 12,
                                ' none and 14, numpts is 3, somaz is 36 and dZ is 12.
                                Do While Jdx < numVerts
                                    Dim nextPoint = lw.GetPoint2dAt(Jdx)
                                    Try
                                        dElev = sTin.FindElevationAtXY(nextPoint.X, nextPoint.Y)
                                        numpts = numpts + 1
                                        somaz = somaz + dElev
                                    Catch
                                        dElev = 0
                                    End Try

                                    Jdx += 1
                                Loop
                                ' If no vertex lies on the surface, the polyline is set to
                                ' elevation 0.
                                If numpts = 0 Then
                                    dZ = 0
                                Else
                                    dZ = somaz / numpts
                                End If
                                ' A lightweight polyline has one elevation for all its vertices,
                                ' so the mean moves the whole polyline to that height.
                                lw.Elevation = dZ
                            End If
                        End If
                    Next
                Else
                    ' With no surface in the drawing, only this message is shown, and the
                    ' transaction below still commits with no changes.
                    MsgBox(I18n.TXT("@cmd_string55"))
                End If

                '*********************************************************

                acTrans.Commit()

            Catch ex As System.Exception
                ed.WriteMessage(ex.Message)
                acTrans.Abort()

            End Try


        End Using



    End Sub

    ''' <summary>
    ''' Returns the point dDist away from pPt in direction dAng, measured in radians from the X
    ''' axis; for (0,0), π/2 and 5, the result is about (0,5). No return type is declared, so
    ''' callers read .X and .Y through late binding.
    ''' </summary>
    Public Shared Function PolarPoints(ByVal pPt As Point2d, ByVal dAng As Double, ByVal dDist As Double)
        'retorna o objecto AutoCadPoint
        Return New Point2d(pPt.X + dDist * Math.Cos(dAng), pPt.Y + dDist * Math.Sin(dAng)) 'dAng is radian
    End Function

End Class
