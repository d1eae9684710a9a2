' Traces surface-runoff paths over the first TIN surface of the active Civil document and draws
' each path in model space as a DBPoint at its start plus a polyline through its recorded
' vertices. CHUVA2 starts a path at every triangle centroid and follows the direction the surface
' reports at each point. DRENAG first shows this form as a dialog, then starts from a thinned
' sample of centroids from pega_pts_sup and walks toward neighbours whose grade lies within the
' MIN_SL..MAX_SL band. taDentro is the inside-the-surface test that ends walks at the boundary.
' Each command keeps an outer transaction open while it reads the surface and commits one inner
' transaction per drawn path, so a failing path aborts only itself.
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports System.Windows.Forms
Imports AGK_Translation_Loader


Partial Public Class DRENAGEM
    Inherits Form

    <CommandMethod("CHUVA2")>
    Public Sub mwd()
        Dim oCivDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDoc As Document = DocumentManager.MdiActiveDocument
        ' ObjectId.GetObject below opens the surface through this top transaction, so it stays
        ' open for the whole triangle loop and is committed or aborted at the end.
        Dim oTrans As Transaction = DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
        Dim oEd As Editor = oDoc.Editor()

        Dim pts As New Point3dCollection

        Dim DB As Database = oDoc.Database
        Dim centro As Point2d
        Try
            ' Captura as superfícies
            Dim SurfIds As ObjectId = oCivDoc.GetSurfaceIds().Item(0)
            ' Item(0) throws when the drawing has no surface, which lands in the outer Catch and
            ' only prints the message; only the first surface is ever traced.
            Dim oSurface As TinSurface = SurfIds.GetObject(OpenMode.ForWrite)
            Dim oGenProp As GeneralSurfaceProperties = oSurface.GetGeneralProperties()

            Dim tris As TinSurfaceTriangleCollection = oSurface.GetTriangles(False)


            For j As Integer = 0 To tris.Count - 1 Step 1
                pts.Clear()
                ' nós do triangulo pt1, pt2, pt3
                Dim X, Y, Z, ANG As Double
                ' The start point is the triangle centroid, the average of its three vertices:
                ' vertices (0,0), (3,0) and (0,3) give (1,1).
                X = (tris(j).Vertex1.Location(0) + tris(j).Vertex2.Location(0) + tris(j).Vertex3.Location(0)) / 3
                Y = (tris(j).Vertex1.Location(1) + tris(j).Vertex2.Location(1) + tris(j).Vertex3.Location(1)) / 3
                Z = (tris(j).Vertex1.Location(2) + tris(j).Vertex2.Location(2) + tris(j).Vertex3.Location(2)) / 3
                centro = New Point2d(X, Y)
                ' Sentinel that no real direction equals, so the first point of the walk is always
                ' recorded.
                ANG = -99999
                ' Caps each path at 1001 steps so a walk that keeps circling still ends.
                For k As Integer = 0 To 1000
                    ' CBool is needed because taDentro is declared without a return type; the walk
                    ' stops as soon as the point leaves the surface.
                    If Not CBool(taDentro(oSurface, centro)) Then
                        Exit For
                    Else

                        Dim ANG2 As Double
                        ANG2 = oSurface.FindDirectionAtXY(centro.X, centro.Y)

                        ' A zero direction ends the path, which also stops a path whose direction
                        ' is exactly 0.
                        If ANG2 = 0 Then
                            Exit For
                        End If

                        ' Only points where the direction changes are recorded, so a straight run
                        ' adds just its first point and the polyline vertices are the turns.
                        If ANG2 <> ANG Then
                            pts.Add(New Point3d(centro.X, centro.Y, oSurface.FindElevationAtXY(centro.X, centro.Y)))
                        End If

                        ' The walk advances by a step of 2 along the current direction, and ANG
                        ' remembers it for the change test on the next step.
                        centro = CType(PolarPoints(centro, ANG2, 2), Point2d)
                        ANG = ANG2

                    End If
                Next



                'Start a transaction
                Using trans As Transaction = DB.TransactionManager.StartTransaction()
                    'Open the Block table for read
                    Dim acBlkTbl As BlockTable = trans.GetObject(DB.BlockTableId, OpenMode.ForRead)
                    'Open the Block table record Model space for write
                    Dim acBlkTblRec As BlockTableRecord = trans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                    Try
                        ' pts(0) throws when nothing was recorded, for example when the centroid's
                        ' direction is already zero; the Catch below then skips this triangle.
                        Dim pto As New Point3d(pts(0).X, pts(0).Y, pts(0).Z)

                        ' Em seguida, adicionaremos o ponto ao DataBase:
                        Dim dbPt As New DBPoint(pto)
                        acBlkTblRec.AppendEntity(dbPt)
                        trans.AddNewlyCreatedDBObject(dbPt, True)


                        ' Vertices go in at consecutive indexes with zero bulge and widths, giving
                        ' straight segments in recording order.
                        Using pLine As New Polyline
                            For i As Integer = 0 To pts.Count - 1
                                pLine.AddVertexAt(i, New Point2d(pts.Item(i).X, pts.Item(i).Y), 0, 0, 0)
                            Next
                            acBlkTblRec.AppendEntity(pLine)
                            trans.AddNewlyCreatedDBObject(pLine, True)
                        End Using

                        ' Committing per triangle saves each path independently of the others.
                        trans.Commit()

                    Catch ex As System.Exception
                        ' A failing path prints the exception message and aborts only its own
                        ' transaction; the loop continues with the next triangle.
                        oEd.WriteMessage(ex.Message)
                        trans.Abort()

                    End Try

                End Using
            Next

            oTrans.Commit()

        Catch ex As System.Exception
            oEd.WriteMessage(ex.Message)
            oTrans.Abort()

        End Try


    End Sub


    ''' <summary>
    ''' Returns True when the surface covers the point and False when the lookup throws.
    ''' Callers read the result as a Boolean.
    ''' </summary>
    Public Function taDentro(oSurface As TinSurface, ponto As Point2d)
        ' The result is an Object holding a Boolean: CHUVA2 converts it with CBool, DRENAG uses it
        ' directly in If.
        Try
            oSurface.FindElevationAtXY(ponto.X, ponto.Y)
            taDentro = True
        Catch
            taDentro = False
        End Try
    End Function

    ''' <summary>
    ''' Intersects the infinite lines through A-B and C-D, not the segments, so the point may lie
    ''' outside both.
    ''' </summary>
    Public Function ptCruza(A As Point2d, B As Point2d, C As Point2d, D As Point2d) As Point2d


        ' m1 and m2 are the rises and n1 and n2 the runs of the two lines.
        Dim m1, m2, n1, n2, px, py As Double

        m1 = B.Y - A.Y
        n1 = B.X - A.X

        m2 = D.Y - C.Y
        n2 = D.X - C.X

        ' Cross-multiplying compares slopes without dividing by a zero run; equal products mean
        ' parallel or coincident lines, two vertical lines included, and then nothing is assigned
        ' so the default Point2d (0,0) is returned.
        If m1 * n2 <> m2 * n1 Then
            ' Equating both line equations multiplied by n1*n2 gives x; for A(0,0), B(2,2),
            ' C(0,2), D(2,0): m1=2, n1=2, m2=-2, n2=2, px = 8/8 = 1 and py = 1, giving (1,1).
            px = ((C.Y - A.Y) * n1 * n2 + m1 * n2 * A.X - m2 * n1 * C.X) / (m1 * n2 - m2 * n1)
            ' y comes from line AB unless it is vertical; then CD cannot also be vertical, since
            ' that case was excluded above, so n2 is nonzero.
            If n1 <> 0 Then
                py = A.Y + m1 / n1 * (px - A.X)
            Else
                py = C.Y + m2 / n2 * (px - C.X)
            End If
            ptCruza = New Point2d(px, py)
        End If

    End Function

    <CommandMethod("CANAL")>
    Public Sub cnl()
        Dim oCivDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDoc As Document = DocumentManager.MdiActiveDocument
        Dim oTrans As Transaction = DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
        Dim oEd As Editor = oDoc.Editor()

        Dim pts As New Point3dCollection

        Dim DB As Database = oDoc.Database
        Dim i, xy() As String
        Dim arq, lin As String

        arq = "c:\teltano\agrocad\data\canal.txt"
        lin = ""
        ' The separator replacement affects only the existence test; the reader opens arq exactly
        ' as written.
        If System.IO.File.Exists(arq.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then
            Dim sr As New System.IO.StreamReader(arq)

            ' Peek returns -1 at end of stream, so every line is read once.
            Do While sr.Peek <> -1
                i = sr.ReadLine

                ' Lines with fewer than three "|"-separated fields are skipped. Only the first three
                ' are printed, each on its own line.
                xy = i.Split("|")
                If xy.Length >= 3 Then
                    lin = lin & xy(0) & vbNewLine
                    lin = lin & xy(1) & vbNewLine
                    lin = lin & xy(2) & vbNewLine
                End If

            Loop
            sr.Close()

            ' All collected fields are written as one message after the whole file is read.
            oEd.WriteMessage(lin)

        Else

            ' A localized message replaces the output when the file is absent.
            oEd.WriteMessage(I18n.TXT("@cmd_string54"))

        End If
        ' The transaction is disposed without commit; this command writes nothing to the drawing.
        oTrans.Dispose()

    End Sub

    Private Sub sair_Click(sender As Object, e As EventArgs) Handles sair.Click
        ' Clearing RODAR tells escoa, which reads the flag after ShowDialog returns, to skip
        ' tracing.
        DRENAGEM.RODAR = False

        Me.Close()

    End Sub



    ''' <summary>
    ''' Returns, as an Object, a Point3dCollection of centroids with their surface elevations; it is
    ''' empty when there is no surface and holds what was collected before any exception.
    ''' </summary>
    Public Function pega_pts_sup()

        Dim oCivDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDoc As Document = DocumentManager.MdiActiveDocument
        ' When called from DRENAG this transaction nests inside that command's open one.
        Dim oTrans As Transaction = DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
        Dim oEd As Editor = oDoc.Editor()

        Dim pts As New Point3dCollection

        Dim DB As Database = oDoc.Database
        Dim centro As Point2d
        Try
            ' Captura as superfícies
            Dim SurfIds As ObjectIdCollection = oCivDoc.GetSurfaceIds
            If SurfIds.Count > 0 Then

                Dim SurfId As ObjectId = SurfIds.Item(0)
                Dim oSurface As TinSurface = SurfId.GetObject(OpenMode.ForWrite)
                Dim oGenProp As GeneralSurfaceProperties = oSurface.GetGeneralProperties()

                Dim tris As TinSurfaceTriangleCollection = oSurface.GetTriangles(False)


                Dim X, Y As Double
                ' nt sets the sampling stride Max(1, Truncate(nt/200)): 1000 triangles give stride
                ' 5 and 200 centroids, 450 give stride 2 and 225, and below 400 every triangle is
                ' used.
                Dim nt As Integer = tris.Count


                pts.Clear()
                ' nós do triangulo pt1, pt2, pt3
                For j As Double = 0 To tris.Count - 1 Step Max(1, Truncate(nt / 200))

                    ' The Double loop counter is converted implicitly to an index.
                    X = (tris(j).Vertex1.Location(0) + tris(j).Vertex2.Location(0) + tris(j).Vertex3.Location(0)) / 3
                    Y = (tris(j).Vertex1.Location(1) + tris(j).Vertex2.Location(1) + tris(j).Vertex3.Location(1)) / 3
                    centro = New Point2d(X, Y)
                    ' A throw here ends the sampling, and the Catch returns the points gathered so
                    ' far.
                    pts.Add(New Point3d(centro.X, centro.Y, oSurface.FindElevationAtXY(centro.X, centro.Y)))

                Next
            Else
                oEd.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            oTrans.Commit()

        Catch ex As System.Exception
            oEd.WriteMessage(ex.Message)
            oTrans.Abort()

        End Try

        Return pts
    End Function


    <CommandMethod("DRENAG")>
    Public Sub escoa()
        Dim oCivDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDoc As Document = DocumentManager.MdiActiveDocument
        Dim oTrans As Transaction = DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
        Dim oEd As Editor = oDoc.Editor()
        Dim pts As New Point3dCollection
        Dim pts2 As New Point3dCollection


        Dim DB As Database = oDoc.Database
        Try
            '*************************
            Dim grade As New DRENAGEM
            ' The modal dialog must close before RODAR is read; its buttons decide whether tracing
            ' runs.
            grade.ShowDialog()
            grade.Dispose()
            '*************************
            If RODAR = True Then

                ' Captura as superfícies
                Dim SurfIds As ObjectIdCollection = oCivDoc.GetSurfaceIds
                If SurfIds.Count > 0 Then
                    Cursor.Current = Cursors.WaitCursor
                    Dim SurfId As ObjectId = SurfIds.Item(0)
                    Dim oSurface As TinSurface = SurfId.GetObject(OpenMode.ForWrite)
                    Dim oGenProp As GeneralSurfaceProperties = oSurface.GetGeneralProperties()

                    'Captura algumas propriedades da superfície
                    Dim oAreaSurface As Double = oSurface.Area
                    Dim oTotalNumberOfPoints As Integer = oGenProp.NumberOfPoints

                    ' The Object result is assigned to a Point3dCollection through late binding.
                    pts = pega_pts_sup()
                    Dim pnt, pnt2 As Point3d
                    Dim Pto1 As Point2d
                    Dim z1, z2 As Double
                    Dim Cota As Double

                    Dim Flag0 As Boolean = True
                    Dim distance As Double = 0
                    Dim declive As Double = 0
                    Dim ang As Double = 0
                    Dim angant As Double
                    For Each p As Point3d In pts

                        ' Sentinel so the first accepted move is always recorded.
                        angant = -9999
                        pts2 = New Point3dCollection

                        pnt2 = p
                        pnt = p
                        ' A start point at the exact origin is left out of the path.
                        If Not (pnt2.X = 0 And pnt2.Y = 0 And pnt2.Z = 0) Then
                            pts2.Add(pnt2)
                        End If

                        Pto1 = New Point2d(pnt.X, pnt.Y)

                        ' Each path takes at most 101 steps of length VL_PASSO.
                        For j2 As Integer = 0 To 100

                            ' z1 is the current point's elevation; every candidate's grade is
                            ' measured from it.
                            z1 = pnt.Z

                            Cota = 0
                            distance = 0
                            declive = 0
                            ' Every step restarts the scan at angle 0, so the first qualifying
                            ' direction in scan order wins.
                            ang = 0

                            Flag0 = True
                            While Flag0


                                ' Candidate point at distance VL_PASSO from the current point in
                                ' direction ang.
                                Pto1 = PolarPoints(New Point2d(pnt.X, pnt.Y), ang, Convert.ToDouble(VL_PASSO))

                                ' A candidate off the surface stops the scan for this step and
                                ' leaves pnt where it is.
                                If taDentro(oSurface, Pto1) Then

                                    Cota = oSurface.FindElevationAtXY(Pto1.X, Pto1.Y)
                                    pnt2 = New Point3d(Pto1.X, Pto1.Y, Cota)
                                    z2 = Cota - z1
                                    distance = Pto1.GetDistanceTo(New Point2d(pnt.X, pnt.Y))

                                    ' Grade in percent: a candidate 10 away and 1 lower gives
                                    ' -1/10*100 = -10, so negative values are downhill; a zero
                                    ' distance gives an infinite or NaN value rather than an
                                    ' exception.
                                    declive = z2 / distance * 100

                                    ' Both band limits are inclusive.
                                    If declive >= Convert.ToDouble(MIN_SL) And declive <= Convert.ToDouble(MAX_SL) Then
                                        '*****************************************************
                                        'ponto que combinar com o DECLIVE 
                                        pnt = pnt2
                                        Flag0 = False

                                        ' The accepted point is recorded only when the direction
                                        ' changed, so straight runs keep just their first moved-to
                                        ' point.
                                        If ang <> angant Then
                                            angant = ang
                                            pts2.Add(pnt)
                                        End If

                                    End If

                                    ' After an acceptance this increment has no effect because the
                                    ' scan is already ending.
                                    ang = ang + 5 * Math.PI / 180 '5 graus
                                    ' When no direction qualified, pnt stays put and the remaining
                                    ' steps repeat the same scan from the same point.
                                    If ang > 2 * Math.PI Then
                                        Flag0 = False
                                    End If

                                Else


                                    Flag0 = False
                                    Exit While
                                End If
                            End While

                        Next
                        ' RODAR is checked again before each path is drawn.
                        If RODAR = True Then
                            'Start a transaction
                            Using trans As Transaction = DB.TransactionManager.StartTransaction()
                                'Open the Block table for read
                                Dim acBlkTbl As BlockTable = trans.GetObject(DB.BlockTableId, OpenMode.ForRead)
                                'Open the Block table record Model space for write
                                Dim acBlkTblRec As BlockTableRecord = trans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                                Try
                                    ' pts2(0) throws when the path is empty, an origin start that
                                    ' never moved; the Catch skips that path.
                                    Dim pto As New Point3d(pts2(0).X, pts2(0).Y, pts2(0).Z)

                                    ' Em seguida, adicionaremos o ponto ao DataBase:
                                    Dim dbPt As New DBPoint(pto)
                                    acBlkTblRec.AppendEntity(dbPt)
                                    trans.AddNewlyCreatedDBObject(dbPt, True)
                                    Using pLine As New Polyline
                                        For i As Integer = 0 To pts2.Count - 1
                                            pLine.AddVertexAt(i, New Point2d(pts2.Item(i).X, pts2.Item(i).Y), 0, 0, 0)
                                        Next
                                        acBlkTblRec.AppendEntity(pLine)
                                        trans.AddNewlyCreatedDBObject(pLine, True)
                                    End Using
                                    trans.Commit()

                                Catch ex As System.Exception
                                    oEd.WriteMessage(ex.Message)
                                    trans.Abort()

                                End Try

                            End Using

                        End If


                    Next
                    ' The default cursor returns once all paths have been processed.
                    Cursor.Current = Cursors.Default
                End If

            End If
            '*****************************************************************************

            oTrans.Commit()
        Catch ex As System.Exception
            oEd.WriteMessage(ex.Message)
            oTrans.Abort()

        End Try


    End Sub


End Class
