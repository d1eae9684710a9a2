' Generates drainage and grid products from a Civil 3D TIN surface. QCHUVA samples the surface
' triangles and traces waterdrop paths from their centroids. It then marks the end points of the
' longer paths as cyan points, using getTriangleCentroid, calculateLongestWaterDrop, filterSinks
' and markSinks in that order inside one transaction. K56h354 stores the first surface in a shared
' field and then opens a modeless dialog. AgkMATV and AgkSupG walk a regular grid over a picked
' surface's extents: the first draws a closed square per accepted node on layer TEMP, writes an
' export profile and queues an export command, and the second builds a new TIN surface from the
' grid points.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports System
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Imports AGK_Translation_Loader
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.Geometry

Partial Public Class Comandos
    ''' <summary>
    ''' Holds the surface chosen by the K56h354 command. It is set just before the modeless dialog
    ''' opens, so it refers to the first surface of the document that was active when that command
    ''' last ran.
    ''' </summary>
    Public Shared oSurface_Shared As Autodesk.Civil.DatabaseServices.TinSurface

    ''' <summary>
    ''' Uses only the first surface the document returns, without prompting. With no surfaces it
    ''' prints a message and commits the empty transaction.
    ''' </summary>
    <CommandMethod("QCHUVA")>
    Public Sub AgkSChu()
        Dim oCDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ACADDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim curEd As Editor = ACADDocument.Editor
        Dim curDb As Database = ACADDocument.Database

        Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
            Try
                Dim allSurfaceIds As ObjectIdCollection = oCDoc.GetSurfaceIds()

                If allSurfaceIds.Count > 0 Then
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    Dim surfaceId As ObjectId = allSurfaceIds.Item(0)

                    'Get the surface
                    Dim oSurface As TinSurface = surfaceId.GetObject(OpenMode.ForWrite)
                    Dim oSurfaceProperties = oSurface.GetGeneralProperties

                    Dim surfaceObjects As ObjectIdCollection = New ObjectIdCollection


                    ' Open the model space
                    Dim objectTable As BlockTable = acTrans.GetObject(curDb.BlockTableId, OpenMode.ForRead)
                    Dim ms As BlockTableRecord = acTrans.GetObject(objectTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                    ' Iterate through the triangles
                    Dim div As Double = Math.Truncate(oSurface.Triangles.Count / 5000) + 1
                    Dim count As Integer = 0

                    For Each oTriangle As TinSurfaceTriangle In oSurface.Triangles
                        ' div keeps the number of sampled triangles near 5000 at most: the
                        ' triangle count is divided by 5000, truncated, and one is added. With
                        ' 12000 triangles div is 3, so count/div is whole only for counts 0, 3, 6
                        ' and so on, giving 4000 samples. With fewer than 5000 triangles div is 1
                        ' and every triangle is used.
                        If count / div = Math.Truncate(count / div) Then

                            Dim triangleCentroid As Point2d = getTriangleCentroid(oTriangle)

                            ' Each sampled centroid yields one or more waterdrop paths as 3D
                            ' polylines. The 25% threshold applied below comes from the longest
                            ' path in this same set, so the filter is relative to each sample
                            ' rather than to the whole surface.
                            Dim drops As ObjectIdCollection = oSurface.Analysis.CreateWaterdrop(triangleCentroid, Autodesk.Civil.WaterdropObjectType.Polyline3D)

                            For Each oWaterdrop As ObjectId In drops
                                surfaceObjects.Add(oWaterdrop)
                            Next
                            '  Filter the sinks of the drops longer than 25% of the longest waterdrop
                            '  and mark them in the model space


                            markSinks(acTrans, filterSinks(drops, calculateLongestWaterDrop(drops)))
                        End If
                        ' count advances for every triangle, sampled or not, so the whole-number
                        ' test above stays tied to the triangle index.
                        count += 1
                    Next


                    System.Windows.Forms.Cursor.Current = Cursors.Default
                Else
                    curEd.WriteMessage(I18n.TXT("@cmd_string64"))
                End If
                ' Commit is reached both after marking sinks and when no surface exists. Any
                ' exception instead aborts, discarding the points added through acTrans so far.
                acTrans.Commit()
            Catch ex As System.Exception
                curEd.WriteMessage(I18n.TXT("@cmd_string29") + " {0}", ex.Message)
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Only picks the surface and hands it to the SCHUVA dialog through oSurface_Shared; no
    ''' drainage analysis happens in this method.
    ''' </summary>
    <CommandMethod("K56h354")>
    Public Sub AgkSChuGradual()
        Dim oCDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ACADDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim curEd As Editor = ACADDocument.Editor
        Dim curDb As Database = ACADDocument.Database
        Dim flagMostraForm As Boolean = False


        Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
            Try
                Dim allSurfaceIds As ObjectIdCollection = oCDoc.GetSurfaceIds()

                If allSurfaceIds.Count > 0 Then
                    Dim surfaceId As ObjectId = allSurfaceIds.Item(0)
                    oSurface_Shared = surfaceId.GetObject(OpenMode.ForWrite)
                    flagMostraForm = True
                Else
                    curEd.WriteMessage(I18n.TXT("@cmd_string64"))
                End If
                acTrans.Commit()
            Catch ex As System.Exception
                curEd.WriteMessage(I18n.TXT("@cmd_string29") + " {0}", ex.Message)
                acTrans.Abort()
            End Try
        End Using

        ' The dialog opens only after the Using block has closed the transaction, and only when a
        ' surface was found.
        If flagMostraForm Then
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(New SCHUVA)
        End If
    End Sub

    ''' <summary>
    ''' Averages the three vertex positions in plan and ignores elevation; vertices (0,0), (3,0) and
    ''' (0,3) give the centroid (1,1).
    ''' </summary>
    Private Function getTriangleCentroid(triangle As TinSurfaceTriangle) As Point2d
        Dim xCentroid As Double = (triangle.Vertex1.Location.X + triangle.Vertex2.Location.X + triangle.Vertex3.Location.X) / 3
        Dim yCentroid As Double = (triangle.Vertex1.Location.Y + triangle.Vertex2.Location.Y + triangle.Vertex3.Location.Y) / 3
        Return New Point2d(xCentroid, yCentroid)
    End Function
    ''' <summary>
    ''' Returns the greatest Length among the drops, or 0 for an empty collection. Each id is
    ''' expected to open as a Polyline3d.
    ''' </summary>
    Public Function calculateLongestWaterDrop(drops As ObjectIdCollection) As Double
        Dim longestWaterDrop As Double = 0
        For Each waterdrop As ObjectId In drops
            Dim currentWaterDrop As Polyline3d = TryCast(waterdrop.GetObject(OpenMode.ForRead), Polyline3d)
            longestWaterDrop = If(currentWaterDrop.Length > longestWaterDrop, currentWaterDrop.Length, longestWaterDrop)
        Next
        Return longestWaterDrop
    End Function
    ''' <summary>
    ''' Keeps the end point of each drop strictly longer than a quarter of longest. With longest
    ''' 100, a drop of 30 is kept and one of exactly 25 is not.
    ''' </summary>
    Public Function filterSinks(drops As ObjectIdCollection, longest As Double) As Point3dCollection
        Dim sinks As New Point3dCollection
        For Each waterdrop As ObjectId In drops
            Dim currentWaterDrop As Polyline3d = TryCast(waterdrop.GetObject(OpenMode.ForRead), Polyline3d)
            If currentWaterDrop.Length > longest * 0.25 Then
                sinks.Add(currentWaterDrop.EndPoint)
            End If
        Next

        Return sinks
    End Function
    ''' <summary>
    ''' Opens model space through the caller's transaction, so the new points commit or roll back
    ''' together with the caller's work.
    ''' </summary>
    Public Sub markSinks(ts As Transaction, sinks As Point3dCollection)
        Dim ACADDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim objectTable As BlockTable = TryCast(ts.GetObject(ACADDocument.Database.BlockTableId, OpenMode.ForRead), BlockTable)
        Dim ms As BlockTableRecord = TryCast(ts.GetObject(objectTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)

        ' PDMODE and PDSIZE are drawing-wide settings, so this changes how every point object in
        ' the drawing is displayed, not only the new sinks. A positive size of 10 makes markers 10
        ' drawing units across.
        ACADDocument.Database.Pdmode = 35
        ACADDocument.Database.Pdsize = 10.0
        For Each point As Point3d In sinks
            Dim pointSink As New DBPoint(point)
            pointSink.SetDatabaseDefaults()
            ' The fixed RGB colour overrides the default colour that SetDatabaseDefaults just
            ' applied.
            pointSink.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 255, 255)
            ms.AppendEntity(pointSink)
            ts.AddNewlyCreatedDBObject(pointSink, True)
        Next
    End Sub
    ''' <summary>
    ''' Requires a surface picked through promptForTinSurface and a positive grid spacing.
    ''' Cancelling either aborts the outer transaction and exits.
    ''' </summary>
    <CommandMethod("AgkMATV")>
    Public Sub AgkMATV()
        Dim oCDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ACADDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tm As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
        Dim curEd As Editor = ACADDocument.Editor
        Dim curDb As Database = ACADDocument.Database
        Try
            'Acha a superfície
            Dim objectSurfaceId As ObjectId = promptForTinSurface()
            If objectSurfaceId = ObjectId.Null Then
                curEd.WriteMessage(vbLf & I18n.TXT("@cmd_string7"))
                tm.Abort()
                Exit Sub
            End If
            Dim allSurfaceIds As ObjectIdCollection = oCDoc.GetSurfaceIds()
            Dim oSurface As TinSurface = objectSurfaceId.GetObject(OpenMode.ForWrite)
            Dim oSurfaceProperties As GeneralSurfaceProperties = oSurface.GetGeneralProperties

            ' Strips every character outside the regex class so the surface name can go straight
            ' into the field-name element of the XML profile below; "Terreno 01" becomes
            ' "Terreno01".
            Dim nomesuperficie As String = System.Text.RegularExpressions.Regex.Replace(oSurface.Name, "[^A-Za-z0-9-_]", "")
            ' Write the export profile file
            Dim cdr_exportProfile As String = "<AdMapExportProfile version=""2.1.3""><LoadedProfileName></LoadedProfileName><StorageOptions><StorageType>FileOneEntityType</StorageType><GeometryType>Polygon</GeometryType><FilePrefix></FilePrefix></StorageOptions><SelectionOptions><UseSelectionSet>1</UseSelectionSet><UseAutoSelection>1</UseAutoSelection></SelectionOptions><TranslationOptions><TreatClosedPolylinesAsPolygons>1</TreatClosedPolylinesAsPolygons><ExplodeBlocks>1</ExplodeBlocks><LayersToLevels><MapLayersToLevels>0</MapLayersToLevels><LayerToLevelMapping/></LayersToLevels></TranslationOptions><TopologyOptions><GroupComplexPolygons>0</GroupComplexPolygons><TopologyName></TopologyName></TopologyOptions><LayerOptions><DoFilterByLayer>1</DoFilterByLayer><LayerList>TEMP</LayerList></LayerOptions><FeatureClassOptions><DoFilterByFeatureClass>0</DoFilterByFeatureClass><FeatureClassList></FeatureClassList></FeatureClassOptions><TableDataOptions><TableDataType>None</TableDataType><Name></Name><SQLKeyOnly>0</SQLKeyOnly></TableDataOptions><CoordSysOptions><DoCoordinateConversion>1</DoCoordinateConversion><CoordSysName>LL84</CoordSysName></CoordSysOptions><TargetNameOptions><FormatName>SHP</FormatName></TargetNameOptions><DriverOptions><NameValuePair><Name>FME_ARC_CHORD_DISTANCE</Name><Value>0.0</Value></NameValuePair><NameValuePair><Name>FDO_SHAPE_DIMENSION</Name><Value>2D</Value></NameValuePair></DriverOptions><UseUniqueKeyField>0</UseUniqueKeyField><UseUniqueKeyFieldName>AdMapKey</UseUniqueKeyFieldName><ExpressionFieldMappings><NameValuePair><Name>" + nomesuperficie + "</Name><Value>.ELEVATION</Value><Datatype>DoubleDataType</Datatype></NameValuePair></ExpressionFieldMappings></AdMapExportProfile>"

            ' The profile exports closed polylines on layer TEMP as polygon shapefile features
            ' converted to LL84, with the polyline elevation written to a field named after the
            ' surface. The file is overwritten on each run.
            Using sw As StreamWriter = New StreamWriter("c:\teltano\agrocad\data\grid.epf", False, Encoding.Default)
                sw.Write(cdr_exportProfile)
                sw.Close()
            End Using

            Dim c As Point3dCollection
            c = New Point3dCollection
            Dim xmin As Double = oSurfaceProperties.MinimumCoordinateX

            Dim ymin As Double = oSurfaceProperties.MinimumCoordinateY
            Dim z As Double = -9999999999

            Dim gridSpaceOpts As New PromptDistanceOptions(vbLf & I18n.TXT("@cmd_string48"))
            gridSpaceOpts.AllowNone = False
            gridSpaceOpts.AllowZero = False
            gridSpaceOpts.AllowNegative = False


            Dim gridSpaceRes As PromptDoubleResult = curEd.GetDistance(gridSpaceOpts)
            If gridSpaceRes.Status <> PromptStatus.OK Then
                tm.Abort()
                Exit Sub
            End If
            Dim gridSpace As Double = CDbl(gridSpaceRes.Value.ToString)

            ' xmin and ymin serve as moving grid cursors that start at the surface minimum. A node
            ' is visited while it is not beyond the maximum. With minimum X 0, maximum X 25 and
            ' spacing 10, the nodes are 0, 10 and 20, and the last cell spans 15 to 25.
            Do While ymin <= oSurfaceProperties.MaximumCoordinateY

                Do While xmin <= oSurfaceProperties.MaximumCoordinateX

                    Dim elevacao As Double = -9999999999
                    ' The node itself is tried first, then the four cell corners in the order
                    ' lower-left, upper-left, upper-right, lower-right. The first one taDentro
                    ' accepts supplies the elevation, so a cell on the surface edge still gets a
                    ' value when only one corner lies on it.
                    If (taDentro(oSurface, New Point2d(xmin, ymin))) Then
                        elevacao = taDentro(oSurface, New Point2d(xmin, ymin))
                    ElseIf (taDentro(oSurface, New Point2d(xmin - gridSpace / 2, ymin - gridSpace / 2))) Then
                        elevacao = taDentro(oSurface, New Point2d(xmin - gridSpace / 2, ymin - gridSpace / 2))
                    ElseIf (taDentro(oSurface, New Point2d(xmin - gridSpace / 2, ymin + gridSpace / 2))) Then
                        elevacao = taDentro(oSurface, New Point2d(xmin - gridSpace / 2, ymin + gridSpace / 2))
                    ElseIf (taDentro(oSurface, New Point2d(xmin + gridSpace / 2, ymin + gridSpace / 2))) Then
                        elevacao = taDentro(oSurface, New Point2d(xmin + gridSpace / 2, ymin + gridSpace / 2))
                    ElseIf (taDentro(oSurface, New Point2d(xmin + gridSpace / 2, ymin - gridSpace / 2))) Then
                        elevacao = taDentro(oSurface, New Point2d(xmin + gridSpace / 2, ymin - gridSpace / 2))
                    End If
                    ' -9999999999 marks a missing elevation, so cells where neither the node nor
                    ' any corner was accepted are skipped.
                    If elevacao > -9999999999 Then
                        ' Each cell gets its own short transaction that commits at once. Cells
                        ' already drawn stay in the drawing even if tm is aborted later.
                        Using ts As Transaction = curDb.TransactionManager.StartTransaction
                            Dim objectTable As BlockTable = ts.GetObject(curDb.BlockTableId, OpenMode.ForRead)
                            Dim ms As BlockTableRecord = ts.GetObject(objectTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                            ' The closed square is centred on the node with side gridSpace. Its
                            ' single Elevation carries the sampled height that the export profile
                            ' maps to the attribute field. Layer TEMP must already exist for the
                            ' assignment below.
                            Using curentPolyline As New Polyline
                                curentPolyline.Layer = "TEMP"
                                curentPolyline.AddVertexAt(0, New Point2d(xmin - gridSpace / 2, ymin - gridSpace / 2), 0, 0, 0)
                                curentPolyline.AddVertexAt(1, New Point2d(xmin - gridSpace / 2, ymin + gridSpace / 2), 0, 0, 0)
                                curentPolyline.AddVertexAt(2, New Point2d(xmin + gridSpace / 2, ymin + gridSpace / 2), 0, 0, 0)
                                curentPolyline.AddVertexAt(3, New Point2d(xmin + gridSpace / 2, ymin - gridSpace / 2), 0, 0, 0)
                                curentPolyline.Elevation = elevacao
                                curentPolyline.Closed = True
                                ms.AppendEntity(curentPolyline)
                                ts.AddNewlyCreatedDBObject(curentPolyline, True)
                            End Using
                            ts.Commit()
                        End Using
                    End If
                    xmin = xmin + gridSpace
                Loop
                ymin = ymin + gridSpace
                ' xmin is reset to the surface minimum after each row, so the next row starts
                ' again at the left edge.
                xmin = oSurfaceProperties.MinimumCoordinateX
            Loop
            ' SendStringToExecute queues the command to run after this command returns, so the
            ' export starts only once the squares are drawn and tm has committed.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("expt_grade ", False, False, False)
            tm.Commit()
        Catch ex As System.Exception
            curEd.WriteMessage(ex.Message)
            tm.Abort()
        End Try
    End Sub
    ''' <summary>
    ''' Samples the picked surface at grid nodes and builds a new TIN surface from them. It uses the
    ''' same prompts, grid walk and cancel handling as AgkMATV.
    ''' </summary>
    <CommandMethod("AgkSupG")>
    Public Sub AgkSUPG()
        Dim oCDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ACADDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tm As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
        Dim curEd As Editor = ACADDocument.Editor
        Dim curDb As Database = ACADDocument.Database
        Try
            'Acha a superfície
            Dim objectSurfaceId As ObjectId = promptForTinSurface()
            If objectSurfaceId = ObjectId.Null Then
                curEd.WriteMessage(vbLf & I18n.TXT("@cmd_string7"))
                tm.Abort()
                Exit Sub
            End If
            Dim allSurfaceIds As ObjectIdCollection = oCDoc.GetSurfaceIds()
            Dim oSurface As TinSurface = objectSurfaceId.GetObject(OpenMode.ForWrite)
            Dim oSurfaceProperties As GeneralSurfaceProperties = oSurface.GetGeneralProperties

            ' Create the new surface to hold the gridded elevations
            Dim c As Point3dCollection
            c = New Point3dCollection
            Dim xmin As Double = oSurfaceProperties.MinimumCoordinateX
            Dim ymin As Double = oSurfaceProperties.MinimumCoordinateY
            Dim z As Double = -9999999999

            Dim gridSpaceOpts As New PromptDistanceOptions(vbLf & I18n.TXT("@cmd_string48"))
            gridSpaceOpts.AllowNone = False
            gridSpaceOpts.AllowZero = False
            gridSpaceOpts.AllowNegative = False


            Dim gridSpaceRes As PromptDoubleResult = curEd.GetDistance(gridSpaceOpts)
            If gridSpaceRes.Status <> PromptStatus.OK Then
                tm.Abort()
                Exit Sub
            End If
            Dim gridSpace As Double = CDbl(gridSpaceRes.Value.ToString)

            Do While ymin <= oSurfaceProperties.MaximumCoordinateY

                Do While xmin <= oSurfaceProperties.MaximumCoordinateX

                    Dim elevacao As Double = -9999999999

                    ' Only the node itself is sampled here, with no corner fallback, so nodes off
                    ' the surface add no vertex.
                    If (taDentro(oSurface, New Point2d(xmin, ymin))) Then

                        elevacao = taDentro(oSurface, New Point2d(xmin, ymin))

                        Using ts As Transaction = curDb.TransactionManager.StartTransaction
                            Dim objectTable As BlockTable = ts.GetObject(curDb.BlockTableId, OpenMode.ForRead)
                            Dim ms As BlockTableRecord = ts.GetObject(objectTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                            ' Points are only collected here; the new surface receives all of them
                            ' at once after the grid has been walked.
                            c.Add(New Point3d(xmin, ymin, elevacao))
                            ts.Commit()
                        End Using
                    End If
                    xmin = xmin + gridSpace
                Loop
                ymin = ymin + gridSpace
                xmin = oSurfaceProperties.MinimumCoordinateX
            Loop

            ' The new surface's name ends with the spacing to two decimals, so a spacing of 5
            ' gives a name ending in "5.00".
            Dim description As String = I18n.TXT("@cmd_string49") + " " + gridSpace.ToString("0.00")
            Dim styleId As ObjectId
            ' The TERRENO surface style is created once, with points and triangles shown in plan,
            ' and is reused on later runs.
            If oCDoc.Styles.SurfaceStyles.Contains("TERRENO") = False Then
                Dim ss As SurfaceStyle = oCDoc.Styles.SurfaceStyles.Add("TERRENO").GetObject(OpenMode.ForWrite)
                ss.GetDisplayStylePlan(SurfaceDisplayStyleType.Points).Visible = True
                ss.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = True
            End If

            styleId = oCDoc.Styles.SurfaceStyles.Item("TERRENO")
            ' Each run creates another surface, named with description and styled with TERRENO.
            objectSurfaceId = TinSurface.Create(description, styleId)

            Dim surface As TinSurface = objectSurfaceId.GetObject(OpenMode.ForWrite)

            ' Vertices are added only when there are at least three points, since fewer cannot
            ' form a triangle. Otherwise a message box is shown instead.
            If c.Count >= 3 Then
                surface.AddVertices(c)

            Else
                MsgBox(I18n.TXT("@cmd_string50"))
            End If
            tm.Commit()
        Catch ex As System.Exception
            curEd.WriteMessage(ex.Message)
            tm.Abort()
        End Try
    End Sub

End Class
