' Two drawing commands sample the first Civil 3D surface of the document along polylines. TVF
' reads the vertices of one picked polyline, looks up the surface elevation under each, writes
' them as X;Y;Z lines to a fixed text file, and then queues the TVM command. DVMAX takes a
' reference elevation from the surface at the midpoint of selected polylines. It then walks a
' second selection of polylines in evenly spaced steps and draws a coloured marker wherever the
' ground differs from that reference by more than a tolerance. Both commands treat a failed
' elevation lookup as elevation 0.
Imports System.IO

Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AGK_Translation_Loader

Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form

    <CommandMethod("TVF")>
    Public Shared Sub ListVertices()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim curDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim db As Database = doc.Database
        Dim points_pol As New Point3dCollection()
        Dim points_surface As New Point3dCollection()

        Dim selRes As PromptEntityResult = ed.GetEntity(I18n.TXT("@cmd_string4") & " ")

        If selRes.Status <> PromptStatus.OK Then Exit Sub

        ' Open the pline to get its vertices
        Using tr As Transaction = db.TransactionManager.StartTransaction()

        Dim obj As DBObject = tr.GetObject(selRes.ObjectId, OpenMode.ForRead)

        ' Lightweight and 2D polylines give their vertices with Z forced to 0, and 3D polylines
        ' keep their own Z. Only X and Y are used later, so the kind of polyline changes nothing
        ' in the output.
        Dim pline = TryCast(obj, Polyline)
        If pline IsNot Nothing Then
            Dim numVerts As Integer = pline.NumberOfVertices

            For i As Integer = 0 To numVerts - 1
                Dim vert As Point2d = pline.GetPoint2dAt(i)
                points_pol.Add(New Point3d(vert.X, vert.Y, 0.0))
            Next
        Else
            Dim pline2D = TryCast(obj, Polyline2d)
            If pline2D IsNot Nothing Then
                ' Iterating a Polyline2d yields the ObjectIds of its vertices, and each vertex is
                ' opened in the same transaction.
                For Each v As ObjectId In pline2D
                    Dim vert As Vertex2d = tr.GetObject(v, OpenMode.ForRead)
                    points_pol.Add(New Point3d(vert.Position.X, vert.Position.Y, 0.0))
                Next
            Else
                Dim pline3D = TryCast(obj, Polyline3d)
                If pline3D IsNot Nothing Then
                    For Each v As ObjectId In pline3D
                        Dim vert As PolylineVertex3d = tr.GetObject(v, OpenMode.ForRead)
                        points_pol.Add(New Point3d(vert.Position.X, vert.Position.Y, vert.Position.Z))
                    Next
                End If
            End If
        End If
        Try
            ' The file is opened for overwrite before the vertex count is checked. Picking an
            ' entity that is none of the three polyline kinds therefore leaves the file empty.
            Using sWriter As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("c:\teltano\agrocad\data\tvf.txt", False, System.Text.Encoding.Default)
            If points_pol.Count > 0 Then
                ' Only the first surface id is used, whatever order the document returns them in.
                Dim ids As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds
                If ids.Count > 0 Then
                    sWriter.WriteLine("INCLUI A TOPOGRAFIA")
                    Dim obj_id As ObjectId = ids.Item(0)
                    ' GetObject without a transaction argument opens the surface through the top
                    ' transaction, which is tr.
                    Dim surf As Autodesk.Civil.DatabaseServices.TinSurface = obj_id.GetObject(OpenMode.ForWrite)
                    Dim tin_prop As Autodesk.Civil.DatabaseServices.SurfaceGeneralProperties = surf.GetGeneralProperties
                    Dim ed_ As Editor = curDoc.Editor

                    Dim oldCount = surf.GetTriangles(False).Count
                    points_surface.Clear()
                    Dim ZZ As Double
                    For i As Integer = 0 To points_pol.Count - 1
                        ' A lookup outside the surface throws, and the 0 written instead cannot be
                        ' told apart in the file from a real elevation of 0.
                        Try
                            ZZ = surf.FindElevationAtXY(points_pol.Item(i).X, points_pol.Item(i).Y)
                        Catch
                            ZZ = 0
                        End Try
                        Dim Pnt As Point3d = New Point3d(points_pol.Item(i).X, points_pol.Item(i).Y, ZZ)
                        points_surface.Add(Pnt)

                        sWriter.WriteLine(points_pol.Item(i).X & ";" & points_pol.Item(i).Y & ";" & ZZ)
                    Next
                    ' Closing here flushes every line to disk before TVM is queued. The trailing
                    ' space acts as Enter, and the queued command runs only after this one
                    ' returns.
                    sWriter.Close()
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("TVM ", False, False, True)
                Else
                    ' Without a surface, the file holds only this one warning line.
                    sWriter.WriteLine("FALTOU A TOPOGRAFIA DO TERRENO")
                    sWriter.Close()
                    MsgBox(I18n.TXT("@cmd_string55"))
                End If

            End If
            End Using
        Catch ex As System.Exception
            ' File or surface errors are only reported. The transaction below is still committed,
            ' although this command changes nothing in the drawing.
            ed.WriteMessage(ex.Message)
        End Try

        tr.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' The polyline is two half-circle arcs (bulge 1) whose width fills them into a solid disk. For
    ''' diameter 2, the vertices sit 0.5 either side of centre and the width is 1, so the disk
    ''' reaches from radius 0 to 1, which is diameter 2.
    ''' </summary>
    Private Shared Sub AddDonut(btr As BlockTableRecord, tr As Transaction, center As Point3d, diameter As Double)
        Dim donut As Polyline = New Polyline(2)
        Dim radius As Double = diameter / 4.0
        donut.AddVertexAt(0, New Point2d(center.X + radius, center.Y), 1.0, 0, 0)
        donut.AddVertexAt(1, New Point2d(center.X - radius, center.Y), 1.0, 0, 0)
        donut.Closed = True
        donut.ConstantWidth = diameter / 2
        btr.AppendEntity(donut)
        tr.AddNewlyCreatedDBObject(donut, True)
    End Sub
    <CommandMethod("DVMAX")>
    Public Shared Sub dvmax()
        Dim prj As CivilDocument = CivilApplication.ActiveDocument
        Dim curDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = curDoc.Editor
        Dim l_pol As New Point3dCollection
        Dim db As Database = curDoc.Database
        ' Surface ids are read before the transaction starts, and only the first one is used
        ' below.
        Dim ids As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds
        ' Each Exit Sub below leaves this Using without Commit, and disposing an uncommitted
        ' transaction discards anything drawn.
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            If ids.Count > 0 Then
                Try
                    Dim obj_id As ObjectId = ids.Item(0)
                    Dim surf As Autodesk.Civil.DatabaseServices.TinSurface = obj_id.GetObject(OpenMode.ForWrite)
                    Dim oPSO As PromptSelectionOptions = New PromptSelectionOptions()
                    Dim oPSR As PromptSelectionResult = ed.GetSelection(oPSO)
                    If oPSR.Status <> PromptStatus.OK Then Exit Sub
                    Dim COTA = 0.0
                    Dim oSS As SelectionSet = oPSR.Value
                    Dim varIDs As ObjectId() = oSS.GetObjectIds
                    Dim ObjIDs2 As New ObjectIdCollection(varIDs)
                    ' COTA is overwritten on every polyline, so the last lightweight polyline in
                    ' the first selection sets the reference. If none is selected, it stays 0.
                    For Each idObj As ObjectId In ObjIDs2

                        ' The class-name test keeps only lightweight polylines, and every other
                        ' selected entity is ignored.
                        If idObj.ObjectClass.Name.Equals("AcDbPolyline") Then    'testa se entidade é Polyline

                            Dim pline As Polyline = TryCast(trans.GetObject(idObj, OpenMode.ForWrite), Polyline)
                            If pline IsNot Nothing Then

                                ' Half the length gives the point midway along the polyline, not
                                ' its centroid.
                                Dim pt As Point3d = pline.GetPointAtDist(pline.Length / 2.0)
                                Try
                                    COTA = surf.FindElevationAtXY(pt.X, pt.Y)
                                Catch
                                    COTA = 0
                                End Try


                            End If
                        End If
                    Next
                    ' The reference elevation is also published as the LISP variable COTA.
                    curDoc.SetLispSymbol("COTA", COTA)
                    'FIM DA SELEÇÃO DO TERRENO

                    'INICIO DA SELEÇÃO DA POLYLINE
                    Dim oPSO2 As PromptSelectionOptions = New PromptSelectionOptions()
                    Dim oPSR2 As PromptSelectionResult = ed.GetSelection(oPSO2)
                    If oPSR2.Status <> PromptStatus.OK Then Exit Sub
                    ' Zero is refused but negative values are accepted. Because the test compares
                    ' against the absolute difference, a negative tolerance marks every sample
                    ' with a nonzero elevation.
                    Dim p_double_tol As New PromptDoubleOptions(I18n.TXT("@cmd_string56"))
                    p_double_tol.AllowZero = False
                    p_double_tol.AllowNegative = True
                    p_double_tol.AllowZero = False
                    p_double_tol.DefaultValue = 2
                    Dim dres_tol As PromptDoubleResult = ed.GetDouble(p_double_tol)
                    If dres_tol.Status <> PromptStatus.OK Then Exit Sub

                    ' Target step length along each segment. It must be positive, which keeps the
                    ' division below defined.
                    Dim opts_spc As New PromptDistanceOptions(vbCrLf & I18n.TXT("@cmd_string79"))
                    opts_spc.AllowNegative = False
                    opts_spc.AllowZero = False
                    opts_spc.DefaultValue = 10
                    Dim d_spacing_res = ed.GetDistance(opts_spc)
                    If d_spacing_res.Status <> PromptStatus.OK Then Exit Sub
                    Dim d_spacing = d_spacing_res.Value

                    Dim oSS2 As SelectionSet = oPSR2.Value
                    Dim varIDs2 As ObjectId() = oSS2.GetObjectIds
                    Dim ObjIDs As New ObjectIdCollection(varIDs2)
                    'LOOP POR TODOS OS OBJETOS SELECIONADOS
                    Dim v_alt As Point3d
                    Dim alt_1 As Double

                    For Each idObj As ObjectId In ObjIDs

                        If idObj.ObjectClass.Name.Equals("AcDbPolyline") Then    'testa se entidade é Polyline

                            Dim pline As Polyline = TryCast(trans.GetObject(idObj, OpenMode.ForWrite), Polyline)
                            If pline IsNot Nothing Then
                                Dim numVerts As Integer = pline.NumberOfVertices
                                Dim i As Integer = 0
                                ' alt_a is reset for each polyline, so the first vertex only seeds
                                ' v_alt and alt_a, and sampling starts on the second vertex.
                                Dim alt_a As Double = 0
                                Do While i < numVerts

                                    Dim vert As Point2d = pline.GetPoint2dAt(i)

                                    ' The vector points from the current vertex back to the
                                    ' previous one. Subtracting π below turns it toward the
                                    ' current vertex.
                                    Dim o_angle As Double = vert.GetVectorTo(New Point2d(v_alt.X, v_alt.Y)).Angle


                                    ' A segment is sampled only when the previous vertex had a
                                    ' nonzero elevation. A vertex off the surface, or at exactly
                                    ' 0, skips the segment that follows it.
                                    If alt_a <> 0 Then
                                        'Calculando a distancia entre os vertices
                                        Dim d_pt As Double = Math.Sqrt((vert.X - v_alt.X) ^ 2 + (vert.Y - v_alt.Y) ^ 2)

                                        'Número de segmentos para o calculo da rampa é atribuido na vertavel d_spacing
                                        Dim nq As Double = 1
                                        Dim dd_spc = d_pt
                                        ' Long segments are split into equal steps between
                                        ' d_spacing and twice d_spacing. For example, a length of
                                        ' 25 with spacing 10 gives nq 2 and steps of 12.5, while a
                                        ' length of 8 stays one step of 8.
                                        If d_pt > d_spacing Then
                                            nq = Math.Truncate(d_pt / d_spacing)
                                            dd_spc = d_pt / nq
                                        End If

                                        vert = PolarPoints(New Point2d(v_alt.X, v_alt.Y), CDbl(o_angle - Math.PI), dd_spc)
                                        For j As Double = 0 To nq - 1
                                            ' Each step starts from v_alt, which is moved to the
                                            ' new sample at the end of the step, so the steps
                                            ' chain from the last sample rather than from the
                                            ' segment start.
                                            vert = PolarPoints(New Point2d(v_alt.X, v_alt.Y), CDbl(o_angle - Math.PI), dd_spc)
                                            Dim d_alt As Double
                                            Try
                                                alt_1 = surf.FindElevationAtXY(vert.X, vert.Y)
                                            Catch
                                                alt_1 = 0
                                            End Try

                                            ' A positive d_alt means the ground at the sample is
                                            ' above the reference COTA.
                                            d_alt = alt_1 - COTA
                                            'Define a declividade
                                            Dim declividade As Double = d_alt / dd_spc
                                            ' A sample whose elevation is 0, including a failed
                                            ' lookup, never gets a marker.
                                            If (Math.Abs(d_alt) > dres_tol.Value) And alt_1 <> 0 Then
                                                ' Each marker has its own transaction nested inside
                                                ' trans.
                                                Using t_0 As Transaction = db.TransactionManager.StartTransaction()
                                                    Dim pt_a As Point2d = PolarPoints(New Point2d(vert.X, vert.Y), CDbl(o_angle - Math.PI), d_spacing / 4)
                                                    Dim pt_b As Point2d = PolarPoints(New Point2d(vert.X, vert.Y), CDbl(o_angle), d_spacing / 4)

                                                    Dim acBlkTbl As BlockTable
                                                    acBlkTbl = t_0.GetObject(db.BlockTableId, OpenMode.ForRead)

                                                    Dim acBlkTblRec As BlockTableRecord
                                                    acBlkTblRec = t_0.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                                                    OpenMode.ForWrite)

                                                    Dim pl_tmp As New Polyline()
                                                    ' Both vertices are inserted at index 0, so pt_b
                                                    ' ends up first. With both widths set to
                                                    ' d_spacing/2, the segment draws as a solid band;
                                                    ' for spacing 10 that band is 5 wide.
                                                    pl_tmp.AddVertexAt(0, pt_a, 0, d_spacing / 2, d_spacing / 2)
                                                    pl_tmp.AddVertexAt(0, pt_b, 0, d_spacing / 2, d_spacing / 2)

                                                    pl_tmp.Layer = "0"
                                                    ' ACI 4 (cyan) marks ground above the reference, and
                                                    ' ACI 1 (red) marks ground at or below it.
                                                    If d_alt > 0 Then
                                                        pl_tmp.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(4))
                                                    Else
                                                        pl_tmp.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(1))
                                                    End If
                                                    acBlkTblRec.AppendEntity(pl_tmp)
                                                    t_0.AddNewlyCreatedDBObject(pl_tmp, True)
                                                    t_0.Commit()
                                                End Using
                                            End If
                                            ' Updating the previous point here is what moves the
                                            ' next step forward.
                                            alt_a = alt_1
                                            v_alt = New Point3d(vert.X, vert.Y, alt_1)
                                        Next
                                    End If
                                    ' After the steps, vert holds the last sample, so the next
                                    ' segment starts from there. For a skipped segment, vert is
                                    ' still the vertex itself.
                                    Try
                                        alt_1 = surf.FindElevationAtXY(vert.X, vert.Y)
                                    Catch
                                        alt_1 = 0
                                    End Try
                                    alt_a = alt_1
                                    v_alt = New Point3d(vert.X, vert.Y, alt_1)
                                    i += 1
                                Loop
                            End If
                        End If
                    Next
                    ' Committing the outer transaction is what keeps every marker drawn in the
                    ' nested transactions.
                    trans.Commit()
                Catch ex As System.Exception
                    ' Any exception discards every marker drawn so far, and its message is shown.
                    ed.WriteMessage(ex.Message)
                    trans.Abort()
                End Try
            Else
                ' With no surface in the document, nothing is prompted or drawn.
                MsgBox(I18n.TXT("@cmd_string55"))
                trans.Abort()
            End If
        End Using
    End Sub

End Class
