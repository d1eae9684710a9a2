' Implements three Civil 3D commands that read the first or a chosen TIN surface and report slopes
' or elevation-band shares. SLAT and k9147 share one pipeline. They walk each selected lightweight
' polyline vertex by vertex, cut each segment into pieces no longer than the user tolerance, and
' sample the surface at two points either side of each piece's midpoint. They then turn the
' elevation difference into a percent cross slope and draw a coloured wide two-vertex polyline
' over each qualifying piece. LEGT instead writes per-band elevation statistics of a surface to a
' text file and queues a follow-up command to consume it.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports System.IO
Imports AGK_Translation_Loader

Partial Public Class DRENAGEM
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Colours every polyline piece by the slope class it falls in, using thresholds and ACI
    ''' colours read from a two-line ranges file, and writes the accumulated length per class to a
    ''' text file.
    ''' </summary>
    <CommandMethod("SLAT")>
    Public Shared Sub classslcl()
        Dim civildoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim oEd As Editor = oDoc.Editor
        Dim myValuesCollection As New Point3dCollection
        Dim lastPt As Point3d
        Dim slmnswrite As Double
        Dim db As Database = oDoc.Database
        ' Only the first surface in the document's list is sampled; with none, the command just
        ' shows a message and aborts.
        Dim SurfaceIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds()
        Using oTrans As Transaction = db.TransactionManager.StartTransaction()
            Try
                If SurfaceIds.Count > 0 Then
                    Dim strfilename As String
                    Dim sr As StreamReader

                    strfilename = "c:\teltano\agrocad\data\RANGES.SLO"
                    Dim SLRANGES() As String = New String() {}
                    Dim CLRANGES() As String = New String() {}
                    ' The ranges file must hold two comma-separated lines: slope thresholds, then
                    ' one ACI colour index per class in the same order.
                    If File.Exists(strfilename.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then
                        sr = New StreamReader(strfilename)
                        SLRANGES = sr.ReadLine().Split(",")
                        CLRANGES = sr.ReadLine().Split(",")
                        sr.Close()
                    Else
                        ' With no ranges file both arrays stay empty, so every piece later falls
                        ' into a class with no colour and nothing is drawn.
                        oEd.WriteMessage(I18n.TXT("@cmd_string54"))
                    End If
                    ' VB array bounds are inclusive, so this holds CLRANGES.Count + 1 length
                    ' totals, one per colour class plus one extra; with no ranges file it still
                    ' has one slot.
                    Dim slcldata(CLRANGES.Count) As Double
                    Dim objControl As ObjectId = SurfaceIds(0)
                    ' GetObject without an explicit transaction resolves through the top
                    ' transaction, here oTrans.
                    Dim tinSurf As TinSurface = objControl.GetObject(OpenMode.ForWrite)
                    Dim selP = New PromptSelectionOptions
                    ' Restricting the selection to the current space keeps the polylines in the
                    ' same space the pieces are appended to.
                    selP.RejectObjectsFromNonCurrentSpace = True
                    Dim ssresult As PromptSelectionResult = oEd.GetSelection(selP)
                    If ssresult.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    End If
                    Dim tolerancia As PromptDoubleResult
                    Dim toldouble As Double
                    Dim xPtoleranceOptions As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & I18n.TXT("@cmd_string79"))
                    xPtoleranceOptions.AllowNegative = False
                    xPtoleranceOptions.AllowZero = False
                    ' The tolerance is the longest piece a segment is split into; zero is refused
                    ' because it is later a divisor.
                    xPtoleranceOptions.DefaultValue = 10
                    tolerancia = oEd.GetDistance(xPtoleranceOptions)
                    If tolerancia.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    Else
                        toldouble = tolerancia.Value
                    End If
                    ' get width
                    Dim larg As PromptDoubleResult
                    Dim largdouble As Double
                    Dim largPtoleranceOptions As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & I18n.TXT("@cmd_string60"))
                    largPtoleranceOptions.AllowNegative = False
                    largPtoleranceOptions.DefaultValue = 1.5
                    largPtoleranceOptions.AllowZero = False
                    largPtoleranceOptions.AllowArbitraryInput = True
                    larg = oEd.GetDistance(largPtoleranceOptions)
                    If larg.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    Else
                        ' Stored as half the entered width: it is the perpendicular offset to each
                        ' sample point and also the drawn polyline's constant width.
                        largdouble = larg.Value / 2.000000000000000
                    End If

                    Dim Ents As New ObjectIdCollection(ssresult.Value.GetObjectIds())
                    For Each ent As ObjectId In Ents
                        ' Only lightweight polylines are processed; other selected objects are
                        ' skipped silently.
                        If ent.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim poly As Polyline
                            poly = TryCast(oTrans.GetObject(ent, OpenMode.ForWrite), Polyline)
                            If Not poly Is Nothing Then
                                Dim numVerts As Integer = poly.NumberOfVertices
                                Dim ctr As Integer = 0

                                Try

                                    Dim pt1 As Point2d
                                    Dim pt2 As Point2d
                                    Dim dist As Double
                                    Dim dist1 As Double
                                    Dim devexy As Double
                                    Dim slmns1 As Double
                                    Dim slmns2 As Double
                                    Dim slmnsw As Double
                                    ' lastPt carries the previous vertex, or the end of the
                                    ' previous piece, so each piece is measured from where the
                                    ' last one ended.
                                    While ctr < numVerts
                                        Dim pts As Point2d = poly.GetPoint2dAt(ctr)
                                        ' The first vertex only seeds lastPt; segments start at
                                        ' the second vertex.
                                        If ctr <> 0 Then
                                            dist = Math.Sqrt((CDbl(lastPt.X) - CDbl(pts.X)) ^ 2.000000000000000 + (CDbl(lastPt.Y) - CDbl(pts.Y)) ^ 2.000000000000000)
                                            ' The vector runs from the current vertex back to
                                            ' lastPt, so ang points backwards along the segment
                                            ' and ang - PI points forward from lastPt.
                                            Dim ang As Double = pts.GetVectorTo(New Point2d(CDbl(lastPt.X), CDbl(lastPt.Y))).Angle
                                            Dim ntblocos As Double = 1
                                            Dim tam As Double = dist
                                            ' Segment split, e.g. dist 25 and tolerance 10:
                                            ' Truncate(2.5) = 2 pieces of 12.5 each. A segment no
                                            ' longer than the tolerance stays one piece of its
                                            ' full length.
                                            If dist > toldouble Then
                                                ntblocos = Math.Truncate(dist / toldouble)
                                                tam = dist / ntblocos
                                            End If
                                            For I = 0 To ntblocos - 1
                                                ' pts is reused as the end of the current piece,
                                                ' stepped tam forward from lastPt, so the loop
                                                ' marches along the segment.
                                                pts = PolarPoints(New Point2d((CDbl(lastPt.X)), (CDbl(lastPt.Y))), ang + (-Math.PI), tam)
                                                ' Midpoint of the piece, from which the two
                                                ' cross-slope samples are taken at right angles to
                                                ' the segment.
                                                Dim ptperp As Point2d = New Point2d(((CDbl(lastPt.X)) + pts.X) / 2, ((CDbl(lastPt.Y)) + pts.Y) / 2)
                                                ' ang - PI/2 and ang + PI/2 are the two
                                                ' perpendiculars, so pt1 and pt2 lie on opposite
                                                ' sides of the piece.
                                                pt1 = PolarPoints(ptperp, ang + (-Math.PI / 2), largdouble)
                                                pt2 = PolarPoints(ptperp, ang + (Math.PI / 2), largdouble)
                                                ' dist1 is the horizontal spacing between the two
                                                ' samples and is the divisor of the slope below.
                                                dist1 = Math.Sqrt((pt1.X - pt2.X) ^ 2.000000000000000 + (pt1.Y - pt2.Y) ^ 2.000000000000000)
                                                Try
                                                    slmns1 = tinSurf.FindElevationAtXY(pt1.X, pt1.Y)
                                                    slmns2 = tinSurf.FindElevationAtXY(pt2.X, pt2.Y)
                                                Catch
                                                    slmns1 = 0
                                                    slmns2 = 0
                                                End Try
                                                ' Percent cross slope, e.g. samples 1.5 apart
                                                ' differing by 0.06 in elevation: 0.06 / 1.5 * 100 =
                                                ' 4%.
                                                slmnsw = (Math.Abs(slmns1 - slmns2) / dist1) * 100.000000000000000
                                                Dim slcl As New List(Of Integer)
                                                ' The colour strings are converted to integers
                                                ' implicitly; a non-numeric entry throws and ends
                                                ' the command through the outer catch.
                                                For Each aslcl As String In CLRANGES
                                                    slcl.Add(aslcl)
                                                Next
                                                Dim ctrl As Integer = 0
                                                Dim ctrl1 As Integer = 0
                                                ' Picks the last threshold not above the slope. With
                                                ' thresholds 0,3,6,12 and a slope of 4.5, ctrl1 ends
                                                ' at 1. The thresholds are compared as numbers
                                                ' through implicit conversion and are expected in
                                                ' ascending order.
                                                For Each SLR As String In SLRANGES

                                                    ' If no threshold is at or below the slope, ctrl1
                                                    ' keeps 0 and the piece falls into the first class.
                                                    If SLR <= slmnsw Then

                                                        ctrl1 = ctrl
                                                    End If
                                                    ctrl = ctrl + 1
                                                Next
                                                Dim escolhacolor As Integer = 1
                                                ' A class index beyond the colour list gives -1, so
                                                ' the piece is neither drawn nor added to the length
                                                ' totals.
                                                If ctrl1 < slcl.Count() Then
                                                    escolhacolor = slcl(ctrl1)
                                                Else
                                                    escolhacolor = -1
                                                End If

                                                ' Colour indices of 0 or below also suppress drawing
                                                ' and the length total.
                                                If escolhacolor > 0 Then
                                                    ' Each piece is added in its own short transaction
                                                    ' nested in oTrans and committed at once.
                                                    Using oTrans1 As Transaction = db.TransactionManager.StartTransaction()
                                                        Dim blkTbl As BlockTable
                                                        blkTbl = oTrans1.GetObject(db.BlockTableId, OpenMode.ForRead)
                                                        Dim blkTblrec As BlockTableRecord
                                                        blkTblrec = oTrans1.GetObject(blkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                                                        Dim polyg As New Polyline()
                                                        ' Both vertices are inserted at index 0, so the
                                                        ' drawn polyline runs from the piece end back to
                                                        ' lastPt. Start and end width are both largdouble.
                                                        polyg.AddVertexAt(0, New Point2d((CDbl(lastPt.X)), (CDbl(lastPt.Y))), 0, largdouble, largdouble)
                                                        polyg.AddVertexAt(0, pts, 0, largdouble, largdouble)
                                                        polyg.Color = Color.FromColorIndex(ColorMethod.ByAci, escolhacolor)
                                                        ' Piece lengths are summed per class across all
                                                        ' selected polylines, since slcldata is created once
                                                        ' per command.
                                                        slcldata(ctrl1) = (slcldata(ctrl1) + tam)
                                                        blkTblrec.AppendEntity(polyg)
                                                        oTrans1.AddNewlyCreatedDBObject(polyg, True)
                                                        oTrans1.Commit()
                                                    End Using
                                                End If
                                                ' Moving lastPt to the piece end makes the next
                                                ' iteration start the next piece from here.
                                                lastPt = New Point3d(CDbl(pts.X), CDbl(pts.Y), 0)
                                            Next

                                        End If
                                        ' Sets lastPt to the current vertex for the next segment;
                                        ' on a split segment this is where the last piece already
                                        ' ended.
                                        lastPt = New Point3d(CDbl(pts.X), CDbl(pts.Y), 0)
                                        ctr = ctr + 1
                                    End While
                                    ' The totals file is created inside the per-polyline loop.
                                    ' Each processed polyline overwrites it with the running
                                    ' totals so far, one line per class slot.
                                    Dim objWriter As New System.IO.StreamWriter("c:\teltano\agrocad\data\MEDIDAS_DECLIVIDADES.txt")
                                    Dim sli As Integer = slcldata.Count - 1
                                    For ictr As Integer = 0 To sli
                                        objWriter.WriteLine(slcldata(ictr).ToString)
                                    Next
                                    objWriter.Close()

                                Catch es As Autodesk.AutoCAD.Runtime.Exception
                                    oEd.WriteMessage(es.Message)
                                End Try
                            End If
                        End If
                    Next

                    ' The queued string runs only after this command returns, so the drawn pieces
                    ' and the totals file already exist when it starts.
                    Application.DocumentManager.MdiActiveDocument.SendStringToExecute("(legendec) ", False, True, False)
                    oTrans.Commit()
                Else

                    ' Reached when the document has no surfaces.
                    MsgBox(I18n.TXT("@cmd_string55"), MsgBoxStyle.OkOnly, Nothing)

                    oTrans.Abort()
                End If
            Catch ex As System.Exception
                oEd.WriteMessage(ex.Message)
                oTrans.Abort()
            End Try
        End Using
    End Sub

    '=========== Specify slopes deeper than given entre dois pontos ===========
    <CommandMethod("k9147")>
    Public Shared Sub idslcl()
        ' Same sampling as SLAT, but with a single slope threshold. Only pieces steeper than it
        ' are drawn, all in ACI colour 1, and no lengths are recorded.
        Dim civildoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim oEd As Editor = oDoc.Editor
        Dim myValuesCollection As New Point3dCollection
        Dim lastPt As Point3d
        Dim slmnswrite As Double
        Dim db As Database = oDoc.Database
        Dim SurfaceIds As ObjectIdCollection = CivilApplication.ActiveDocument.GetSurfaceIds()
        Using oTrans As Transaction = db.TransactionManager.StartTransaction()
            Try
                If SurfaceIds.Count > 0 Then
                    Dim objControl As ObjectId = SurfaceIds(0)
                    Dim tinSurf As TinSurface = objControl.GetObject(OpenMode.ForWrite)
                    Dim selP = New PromptSelectionOptions
                    selP.RejectObjectsFromNonCurrentSpace = True
                    Dim ssresult As PromptSelectionResult = oEd.GetSelection(selP)
                    If ssresult.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    End If

                    Dim slcl As PromptDoubleResult
                    Dim slcldouble As Double
                    ' The threshold is in percent, matching slmnsw, with a default of 4.
                    Dim slclRes As PromptDoubleOptions = New PromptDoubleOptions(I18n.TXT("@cmd_string56"))
                    slclRes.AllowZero = False
                    slclRes.AllowNegative = False
                    slclRes.AllowZero = False
                    slclRes.DefaultValue = 4
                    slcl = oEd.GetDouble(slclRes)
                    If slcl.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    End If

                    Dim tolerancia As PromptDoubleResult
                    Dim toldouble As Double
                    Dim xPtoleranceOptions As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & I18n.TXT("@cmd_string79"))
                    xPtoleranceOptions.AllowNegative = False
                    xPtoleranceOptions.AllowZero = False
                    xPtoleranceOptions.DefaultValue = 10
                    tolerancia = oEd.GetDistance(xPtoleranceOptions)
                    If tolerancia.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    Else
                        toldouble = tolerancia.Value

                    End If
                    ' get width
                    Dim larg As PromptDoubleResult
                    Dim largdouble As Double
                    Dim largPtoleranceOptions As PromptDistanceOptions = New PromptDistanceOptions(vbCrLf & I18n.TXT("@cmd_string60"))
                    largPtoleranceOptions.AllowNegative = False
                    largPtoleranceOptions.DefaultValue = 1.5
                    largPtoleranceOptions.AllowZero = False
                    largPtoleranceOptions.AllowArbitraryInput = True
                    larg = oEd.GetDistance(largPtoleranceOptions)
                    If larg.Status <> PromptStatus.OK Then
                        oTrans.Abort()
                        Exit Sub
                    Else
                        largdouble = larg.Value / 2.000000000000000
                    End If

                    Dim Ents As New ObjectIdCollection(ssresult.Value.GetObjectIds())
                    For Each ent As ObjectId In Ents
                        If ent.ObjectClass.Name.Equals("AcDbPolyline") Then
                            Dim poly As Polyline
                            poly = TryCast(oTrans.GetObject(ent, OpenMode.ForWrite), Polyline)
                            If Not poly Is Nothing Then
                                Dim numVerts As Integer = poly.NumberOfVertices
                                Dim ctr As Integer = 0

                                Try
                                    Dim pt1 As Point2d
                                    Dim pt2 As Point2d
                                    Dim dist As Double
                                    Dim dist1 As Double
                                    Dim devexy As Double
                                    Dim slmns1 As Double
                                    Dim slmns2 As Double
                                    Dim slmnsw As Double
                                    While ctr < numVerts
                                        Dim pts As Point2d = poly.GetPoint2dAt(ctr)
                                        If ctr <> 0 Then
                                            dist = Math.Sqrt((CDbl(lastPt.X) - CDbl(pts.X)) ^ 2.000000000000000 + (CDbl(lastPt.Y) - CDbl(pts.Y)) ^ 2.000000000000000)
                                            Dim ang As Double = pts.GetVectorTo(New Point2d(CDbl(lastPt.X), CDbl(lastPt.Y))).Angle
                                            Dim ntblocos As Double = 1
                                            Dim tam As Double = dist
                                            ' Same splitting as SLAT: a segment longer than the
                                            ' tolerance becomes Truncate(dist / tolerance) equal
                                            ' pieces, otherwise one piece.
                                            If dist > toldouble Then
                                                ntblocos = Math.Truncate(dist / toldouble)
                                                tam = dist / ntblocos
                                            End If
                                            For I = 0 To ntblocos - 1
                                                pts = PolarPoints(New Point2d((CDbl(lastPt.X)), (CDbl(lastPt.Y))), ang + (-Math.PI), tam)
                                                Dim ptperp As Point2d = New Point2d(((CDbl(lastPt.X)) + pts.X) / 2, ((CDbl(lastPt.Y)) + pts.Y) / 2)
                                                pt1 = PolarPoints(ptperp, ang + (-Math.PI / 2), largdouble)
                                                pt2 = PolarPoints(ptperp, ang + (Math.PI / 2), largdouble)
                                                dist1 = Math.Sqrt((pt1.X - pt2.X) ^ 2.000000000000000 + (pt1.Y - pt2.Y) ^ 2.000000000000000)
                                                Try
                                                    slmns1 = tinSurf.FindElevationAtXY(pt1.X, pt1.Y)
                                                    slmns2 = tinSurf.FindElevationAtXY(pt2.X, pt2.Y)
                                                Catch
                                                    slmns1 = 0
                                                    slmns2 = 0
                                                End Try
                                                ' Same percent cross slope as in SLAT; failed
                                                ' samples give 0 and are never drawn, because the
                                                ' threshold must be above zero.
                                                slmnsw = (Math.Abs(slmns1 - slmns2) / dist1) * 100.000000000000000
                                                ' Strictly greater, so a piece exactly at the
                                                ' threshold is left undrawn.
                                                If slmnsw > slcl.Value Then
                                                    Using oTrans1 As Transaction = db.TransactionManager.StartTransaction()
                                                        Dim blkTbl As BlockTable
                                                        blkTbl = oTrans1.GetObject(db.BlockTableId, OpenMode.ForRead)
                                                        Dim blkTblrec As BlockTableRecord
                                                        blkTblrec = oTrans1.GetObject(blkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                                                        Dim polyg As New Polyline()
                                                        polyg.AddVertexAt(0, New Point2d((CDbl(lastPt.X)), (CDbl(lastPt.Y))), 0, largdouble, largdouble)
                                                        polyg.AddVertexAt(0, pts, 0, largdouble, largdouble)
                                                        ' ACI colour 1 is used for every flagged piece.
                                                        polyg.Color = Color.FromColorIndex(ColorMethod.ByAci, 1)
                                                        blkTblrec.AppendEntity(polyg)
                                                        oTrans1.AddNewlyCreatedDBObject(polyg, True)
                                                        oTrans1.Commit()
                                                    End Using
                                                End If
                                                lastPt = New Point3d(CDbl(pts.X), CDbl(pts.Y), 0)
                                            Next

                                        End If
                                        lastPt = New Point3d(CDbl(pts.X), CDbl(pts.Y), 0)
                                        ctr = ctr + 1
                                    End While

                                Catch es As Autodesk.AutoCAD.Runtime.Exception
                                    ' An AutoCAD error on any polyline aborts the whole command,
                                    ' discarding work that oTrans owns. Pieces already committed
                                    ' in their own nested transactions may not be rolled back by
                                    ' this.
                                    oEd.WriteMessage(es.Message)
                                    oTrans.Abort()
                                    Exit Sub
                                End Try
                            End If
                        End If
                    Next

                    ' Committing the outer transaction is what finally keeps the nested pieces,
                    ' since nested commits hand their changes to it.
                    oTrans.Commit()
                Else

                    MsgBox(I18n.TXT("@cmd_string55"), MsgBoxStyle.OkOnly, Nothing)
                    oTrans.Abort()
                    Exit Sub
                End If
            Catch ex As System.Exception
                oEd.WriteMessage(ex.Message)
                oTrans.Abort()
                Exit Sub
            End Try
        End Using


    End Sub
    ''' <summary>
    ''' Asks for a surface handle and writes one line per elevation-analysis band, with the share of
    ''' sampled elevations in that band and the matching share of 2D area. It then queues a command
    ''' to read the file.
    ''' </summary>
    <CommandMethod("LEGT")>
    Public Shared Sub legt()
        Dim doc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor
        Dim surfid As ObjectId
        Using acLckDocTrn As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                ' Spaces are disallowed because a handle is a single hexadecimal token.
                Dim pHandleOptions As New PromptStringOptions(vbLf & "Handle: ")
                pHandleOptions.AllowSpaces = False
                Dim pHandleResult As PromptResult
                pHandleResult = acDoc.Editor.GetString(pHandleOptions)
                If pHandleResult.Status <> PromptStatus.OK Then
                    Exit Sub
                End If
                ' The handle is parsed as base 16; text that is not hexadecimal throws and is
                ' reported by the catch below.
                Dim objHandle As Int64 = System.Convert.ToInt64((pHandleResult.StringResult), 16)
                Dim HndlRef As Handle = New Handle(objHandle)
                ' False means no object is created when the handle is absent.
                Dim objcontrol As ObjectId = acCurDb.GetObjectId(False, HndlRef, 0)
                If objcontrol <> ObjectId.Null Then

                    ' An object that is not a TIN surface fails the implicit cast and is reported
                    ' through the catch.
                    Dim tinSurf As TinSurface = objcontrol.GetObject(OpenMode.ForWrite)
                    ' Each element is one band of the surface's elevation analysis, with its own
                    ' min, max and colour scheme.
                    Dim surfdata() As SurfaceAnalysisElevationData = tinSurf.Analysis.GetElevationData()
                    Dim minmin As Double = 0
                    Dim maxmax As Double = 0
                    Dim desc As String

                    ' Planar (2D) area, split between bands in proportion to their share of
                    ' samples.
                    Dim surfarea = tinSurf.GetTerrainProperties.SurfaceArea2D
                    Dim arr As New List(Of System.Double)
                    ' Each triangle adds its three vertex elevations, so a vertex shared by
                    ' several triangles is counted once per triangle.
                    For Each item As TinSurfaceTriangle In tinSurf.Triangles
                        arr.Add(item.Vertex1.Location.Z)
                        arr.Add(item.Vertex2.Location.Z)
                        arr.Add(item.Vertex3.Location.Z)
                    Next
                    Dim filename As String = "c:\\teltano\\agrocad\\data\\legtema.txt"
                    ' The file is overwritten each run, using the system's default ANSI encoding.
                    Dim objWriter As New System.IO.StreamWriter(filename.Replace("\"c, IO.Path.DirectorySeparatorChar), False, System.Text.Encoding.Default)
                    objWriter.WriteLine(tinSurf.Name)
                    ' Output layout: the surface name on the first line, then one line per band.
                    Dim slj As Integer = surfdata.Count() - 1
                    For ictr As Integer = 0 To slj
                        minmin = surfdata(ictr).MinimumElevation
                        maxmax = surfdata(ictr).MaximumElevation
                        desc = surfdata(ictr).Scheme.ColorNameForDisplay
                        Dim selectedResult As New List(Of Double)
                        Dim NumResult As Long = arr.Count()
                        Dim percresult As Double = 0
                        For Each valor As Double In arr
                            ' Both bounds are inclusive, so a value exactly on a shared band
                            ' boundary is counted in both adjacent bands.
                            If valor >= minmin And valor <= maxmax Then
                                selectedResult.Add(valor)
                            End If
                        Next
                        ' Share of samples in the band. E.g. 75 of 300 samples gives 25%. A
                        ' surface without triangles gives 0/0, which is NaN in floating-point
                        ' division.
                        percresult = selectedResult.Count / arr.Count * 100
                        ' Line format min;max;colour name;percent;area. With 25% and a 2D area of
                        ' 1000 the last field is 250. Numbers use the current culture's
                        ' formatting.
                        objWriter.WriteLine(minmin.ToString + ";" + maxmax.ToString + ";" + desc + ";" + percresult.ToString + ";" + (surfarea * percresult / 100).ToString)
                    Next
                    objWriter.Close()
                    ' Queued to run once this command ends, after the file has been closed.
                    Application.DocumentManager.MdiActiveDocument.SendStringToExecute("(legentema) ", False, True, False)
                End If
            Catch ex As System.Exception
                ' The transaction is never committed, so disposing it at End Using discards
                ' anything opened through it.
                acEd.WriteMessage(ex.Message)
            End Try
        End Using
    End Sub
End Class
