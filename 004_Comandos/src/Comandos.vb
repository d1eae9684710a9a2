' Registers Civil 3D commands that work on the drawing's TIN surfaces. One reports area, slope,
' elevation and count statistics, one sets a maximum triangle length and rebuilds, and the others
' smooth a surface by natural-neighbor interpolation or kriging. Each command starts a transaction
' on the active document's database, mostly works on the first id returned by GetSurfaceIds, and
' ends by committing or, on a caught exception, writing the message to the command line and
' aborting. The natural-neighbor commands share one pattern: a rectangular output region from the
' surface's X and Y extents, an OutputLocations value that is a different power of two in each
' command, and a report of how many points the operation produced. All user-facing text comes from
' I18n.TXT keys.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Imports AGK_Translation_Loader

Imports BrameZo.MyDrawings
Imports BrameZo.MyUtilities

Imports System.Windows.Forms

Partial Public Class Comandos

    'Funcion que calcula el area de una superficie
    <CommandMethod("AgkSEst")>
    Public Sub EstSup()
        ' The Civil document supplies the surface ids, and the AutoCAD document supplies the
        ' editor for error output; both refer to the active drawing.
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ed As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor

        ' GetSurfaceIds is called again inside the transaction, so the id read there is the one
        ' this test sees as present.
        If civilDoc.GetSurfaceIds.Count > 0 Then
            ' Using disposes the transaction on every path, including exceptions that the catch
            ' below does not handle.
            Using tr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
                Try
                    ' Only the first surface in the collection is reported, however many the
                    ' drawing holds.
                    Dim x As ObjectId = civilDoc.GetSurfaceIds.Item(0)
                    ' The object is assigned straight to TinSurface, so the first surface must be
                    ' a TIN surface for this conversion to succeed.
                    Dim surf As TinSurface = x.GetObject(OpenMode.ForRead)
                    ' The three property sets are snapshots read once here; the message below
                    ' takes areas and slopes from the terrain set, elevations and point count from
                    ' the general set, and the triangle count from the TIN set.
                    Dim stp As TerrainSurfaceProperties = surf.GetTerrainProperties
                    Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                    Dim stip As TinSurfaceProperties = surf.GetTinProperties

                    ' Slopes are multiplied by 100 to show them as percentages, and every value is
                    ' rounded to two decimals with AwayFromZero, so a product of 2.125 shows as
                    ' 2.13 rather than the 2.12 that banker's rounding would give. Point and
                    ' triangle counts are appended without rounding.
                    MsgBox(I18n.TXT("@cmd_string65") & Math.Round(stp.SurfaceArea2D, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string66") & vbLf &
                           I18n.TXT("@cmd_string67") & Math.Round(stp.SurfaceArea3D, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string66") & vbLf & vbLf &
                           I18n.TXT("@cmd_string68") & Math.Round(stp.MinimumGradeOrSlope * 100, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string69") & vbLf &
                           I18n.TXT("@cmd_string70") & Math.Round(stp.MaximumGradeOrSlope * 100, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string69") & vbLf &
                           I18n.TXT("@cmd_string71") & Math.Round(stp.MeanGradeOrSlope * 100, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string69") & vbLf & vbLf &
                           I18n.TXT("@cmd_string72") & Math.Round(sgp.MinimumElevation, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string73") & vbLf &
                           I18n.TXT("@cmd_string74") & Math.Round(sgp.MaximumElevation, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string73") & vbLf &
                           I18n.TXT("@cmd_string75") & Math.Round(sgp.MeanElevation, 2, MidpointRounding.AwayFromZero) _
                           & I18n.TXT("@cmd_string73") & vbLf & vbLf &
                           I18n.TXT("@cmd_string76") & sgp.NumberOfPoints & vbLf &
                           I18n.TXT("@cmd_string77") & stip.NumberOfTriangles, vbInformation, I18n.TXT("@cmd_string78"))

                    ' The surface was opened only for read, so committing changes nothing in the
                    ' drawing and just closes the transaction.
                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Only Autodesk.AutoCAD.Runtime.Exception is caught; other exception types
                    ' leave the command, and the Using block still disposes the transaction.
                    ed.WriteMessage(ex.Message)
                    tr.Abort()
                End Try
            End Using
        Else
            ' Without any surface the command shows a message box and never starts a transaction.
            MsgBox(I18n.TXT("@cmd_string64"))
        End If

    End Sub

    'Funcion que pondra los puntos de una superficie en modo random
    <CommandMethod("AgkSmRnd")>
    Public Sub AgkSmRnd()
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        ' The transaction is started outside the Try and is not in a Using block, so each exit
        ' path below must end it with Commit or Abort.
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds
            If aos.Count > 0 Then
                Dim surfId As ObjectId = aos(0)
                Dim ptosROpts As PromptIntegerOptions = New PromptIntegerOptions(vbLf & I18n.TXT("@cmd_string25"))
                ' The prompt accepts only a positive whole number: empty input, zero and negatives
                ' are rejected by the editor before a result comes back.
                ptosROpts.AllowNone = False : ptosROpts.AllowZero = False : ptosROpts.AllowNegative = False

                Dim ptoRes As PromptIntegerResult = ed.GetInteger(ptosROpts)
                ' Cancelling or any other non-OK status aborts the unused transaction and leaves
                ' the surface untouched.
                If ptoRes.Status <> PromptStatus.OK Then
                    tran.Abort()
                    Return
                End If
                ' The integer is turned into a string and converted back to Integer by the
                ' assignment, so ptoSR holds the same value the user typed.
                Dim ptoSR As Integer = ptoRes.Value.ToString()
                ' Opened for write because SmoothSurfaceByNNI adds points to this surface.
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                Dim p3dcol As Point3dCollection = New Point3dCollection

                ' The four corners of the surface's XY bounding box, at Z 0, form the output
                ' region; with X from 100 to 300 and Y from 50 to 150 the corners are (100,50),
                ' (100,150), (300,150) and (300,50), in that order.
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MinimumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MinimumCoordinateY, 0.0))

                Dim surfOptions As SurfacePointOutputOptions = New SurfacePointOutputOptions()
                ' The product is 2 to the 22nd, 4194304; the contour, grid and edge commands use 2
                ' to the 21st, 20th and 23rd.
                surfOptions.OutputLocations = 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2
                ' The count the user entered is handed to the smoothing options as the number of
                ' random points.
                surfOptions.RandomPointsNumber = ptoSR
                ' OutputRegions takes an array of point collections; this one holds the single
                ' bounding rectangle.
                surfOptions.OutputRegions = {p3dcol}

                Dim ptos As SurfaceOperationSmooth = surf.SmoothSurfaceByNNI(surfOptions)
                ' OutPutPoints on the returned operation gives the count of points the smoothing
                ' produced, which fills the {0} placeholder.
                ed.WriteMessage(I18n.TXT("@cmd_string26") & " {0}" & vbLf, ptos.OutPutPoints.Count)
            Else
                ed.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            ' Reached both after smoothing and when no surface exists, so the transaction is
            ' committed in either case.
            tran.Commit()
        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)
            tran.Abort()
        End Try
    End Sub

    'Funcion que pondra los puntos de una superficie en modo contorno
    <CommandMethod("AgkSmCnt")>
    Public Sub AgkSmCnt()
        ' Same flow as AgkSmRnd except that no value is asked for: only the region and the output
        ' location value are set.
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds
            If aos.Count > 0 Then
                Dim surfId As ObjectId = aos(0)
                ' The first surface is opened for write before any properties are read, since
                ' smoothing modifies it.
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                Dim p3dcol As Point3dCollection = New Point3dCollection

                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MinimumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MinimumCoordinateY, 0.0))

                Dim surfOptions As SurfacePointOutputOptions = New SurfacePointOutputOptions()
                ' 2 to the 21st, 2097152. No point count or spacing is set here, so the smoothing
                ' runs with just this value and the region.
                surfOptions.OutputLocations = 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2
                surfOptions.OutputRegions = {p3dcol}

                Dim ptos As SurfaceOperationSmooth = surf.SmoothSurfaceByNNI(surfOptions)
                ed.WriteMessage(I18n.TXT("@cmd_string26") & " {0}" & vbLf, ptos.OutPutPoints.Count)
            Else
                ed.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            tran.Commit()
        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)
            tran.Abort()
        End Try
    End Sub

    'Modifica la longitud maxima de los triangulos
    <CommandMethod("AgkMxTri")>
    Public Sub AgkMxTri()
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            ' The length prompt rejects empty input, zero and negative numbers, so any accepted
            ' limit is greater than zero.
            Dim longSR As PromptDoubleOptions = New PromptDoubleOptions(vbLf & I18n.TXT("@cmd_string27"))
            longSR.AllowNone = False : longSR.AllowZero = False : longSR.AllowNegative = False

            Dim longRes As PromptDoubleResult = ed.GetDouble(longSR)
            ' On cancel the transaction is aborted before any surface is opened.
            If longRes.Status <> PromptStatus.OK Then
                tran.Abort()
                Return
            End If
            Dim longS As Double = longRes.Value
            ' The value passes through a string and back to Double, so longST equals longS.
            Dim longST As Double = longS.ToString
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds

            ' Unlike the other commands, this one applies the limit to every TIN surface in the
            ' drawing. When there are none, the loop does nothing and the commit is empty.
            For Each surfId As ObjectId In aos
                ' TryCast yields Nothing for surfaces that are not TIN surfaces, and those are
                ' skipped rather than raising an error.
                Dim surf As TinSurface = TryCast(surfId.GetObject(OpenMode.ForWrite), TinSurface)
                If surf Is Nothing Then Continue For
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties

                ' The limit is switched on before its value is set, and both take effect only
                ' through the Rebuild call.
                surf.BuildOptions.UseMaximumTriangleLength = True
                surf.BuildOptions.MaximumTriangleLength = longST
                ' Each surface is rebuilt inside the loop, so a failure on one surface aborts the
                ' whole transaction, including surfaces already rebuilt.
                surf.Rebuild()
            Next

            tran.Commit()
        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)
            tran.Abort()
        End Try
    End Sub

    'Funcion que genera las cotas de una superficie en modo rejilla (grid)
    <CommandMethod("AgkSmGrd")>
    Public Sub AgkSmGrd()
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds

            If aos.Count > 0 Then
                ' GetDistance lets the user type a spacing or pick two points; zero and negative
                ' distances are rejected.
                Dim gridSR As PromptDistanceOptions = New PromptDistanceOptions(vbLf & I18n.TXT("@cmd_string28"))
                gridSR.AllowZero = False : gridSR.AllowNegative = False
                Dim gridRes As PromptDoubleResult = ed.GetDistance(gridSR)
                If gridRes.Status <> PromptStatus.OK Then
                    tran.Abort()
                    Return
                End If
                ' The distance passes through a string and back to Double before being used as the
                ' grid spacing.
                Dim gridS As Double = gridRes.Value.ToString()
                Dim surfId As ObjectId = aos(0)
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                Dim p3dcol As Point3dCollection = New Point3dCollection

                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MinimumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MinimumCoordinateY, 0.0))

                Dim surfOptions As SurfacePointOutputOptions = New SurfacePointOutputOptions()
                ' 2 to the 20th, 1048576, the output location value for this grid variant.
                surfOptions.OutputLocations = 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2
                surfOptions.OutputRegions = {p3dcol}
                ' The same spacing on X and Y gives square cells; a spacing of 5 over a 100 by 50
                ' extent gives about 20 by 10 cells.
                surfOptions.GridSpacingX = gridS
                surfOptions.GridSpacingY = gridS
                ' Orientation 0 keeps the grid aligned with the drawing's X and Y axes.
                surfOptions.GridOrientation = 0.0

                Dim ptos As SurfaceOperationSmooth = surf.SmoothSurfaceByNNI(surfOptions)
                ed.WriteMessage(I18n.TXT("@cmd_string26") & " {0}" & vbLf, ptos.OutPutPoints.Count)
            Else
                ed.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            tran.Commit()
        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)
            tran.Abort()
        End Try
    End Sub

    'Funcion que genera las cotas de una superficie a traves de los bordes
    <CommandMethod("AgkSmEdg")>
    Public Sub AgkSmEdg()
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds

            If aos.Count > 0 Then
                Dim surfId As ObjectId = aos(0)
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                Dim p3dcol As Point3dCollection = New Point3dCollection

                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MinimumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MinimumCoordinateY, 0.0))

                Dim surfOptions As SurfacePointOutputOptions = New SurfacePointOutputOptions()
                ' 2 to the 23rd, 8388608, the output location value for this edge variant.
                surfOptions.OutputLocations = 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2

                Dim edges As List(Of TinSurfaceEdge) = New List(Of TinSurfaceEdge)
                ' The triangle collection is copied into an array so it can be indexed in the loop
                ' below.
                Dim triangularray() As TinSurfaceTriangle = surf.GetTriangles(True).ToArray()
                Dim numbtri As Integer = triangularray.Count

                ' Each triangle adds its three edges in order, so the list holds three entries per
                ' triangle: 2 triangles give 6 entries.
                For i = 0 To numbtri - 1
                    edges.Add(triangularray(i).Edge1)
                    edges.Add(triangularray(i).Edge2)
                    edges.Add(triangularray(i).Edge3)
                Next

                ' The collected edge list is given to the smoothing options before the operation
                ' runs.
                surfOptions.Edges = edges

                Dim ptos As SurfaceOperationSmooth = surf.SmoothSurfaceByNNI(surfOptions)
                ed.WriteMessage(I18n.TXT("@cmd_string26") & " {0}" & vbLf, ptos.OutPutPoints.Count)
            Else
                ed.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            tran.Commit()
        Catch ex As System.Exception
            ed.WriteMessage(ex.Message)
            tran.Abort()
        End Try
    End Sub

    'Funcion que genera las cotas de una superficie en modo kriging
    Public Sub AgkSmKgg()
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds

            If aos.Count > 0 Then
                Dim surfId As ObjectId = aos(0)
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                Dim p3dcol As Point3dCollection = New Point3dCollection

                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MinimumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MinimumCoordinateY, 0.0))

                ' Kriging takes two option objects: the method options for the model and samples,
                ' and the same output options type used by the natural-neighbor commands.
                Dim kriO As KrigingMethodOptions = New KrigingMethodOptions()
                Dim surfOptions As SurfacePointOutputOptions = New SurfacePointOutputOptions()
                surfOptions.OutputRegions = {p3dcol}
                ' A fixed count of 100 random points is used here instead of asking the user.
                surfOptions.RandomPointsNumber = 100

                ' 2 to the 11th, 2048, assigned to the semivariogram model.
                kriO.SemivariogramModel = 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2
                kriO.SampleVertices = surf.GetVerticesInsideBorder(p3dcol)
                kriO.SampleVertices = surf.Vertices

                ' Rebuild runs right after the kriging call, so the surface is recomputed inside
                ' the same transaction before the commit.
                surf.SmoothSurfaceByKriging(kriO, surfOptions)
                surf.Rebuild()
            Else
                ed.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            tran.Commit()
        Catch ex As System.Exception
            ' Errors here are prefixed with the text for @cmd_string29 before the exception
            ' message.
            ed.WriteMessage(I18n.TXT("@cmd_string29") & ex.Message)
            tran.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Registered as the Krig command, it runs the same kriging steps as AgkSmKgg on the first
    ''' surface, with the same fixed model and point count.
    ''' </summary>
    <CommandMethod("Krig")>
    Public Sub test()
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ade As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim tran As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim ed As Editor = ade.Editor

        Try
            Dim aos As ObjectIdCollection = civilDoc.GetSurfaceIds

            If aos.Count > 0 Then
                ' Like the other smoothing commands, only the first surface id is used.
                Dim surfId As ObjectId = aos(0)
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                Dim sgp As GeneralSurfaceProperties = surf.GetGeneralProperties
                Dim p3dcol As Point3dCollection = New Point3dCollection

                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MinimumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MinimumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MaximumCoordinateY, 0.0))
                p3dcol.Add(New Point3d(sgp.MaximumCoordinateX, sgp.MinimumCoordinateY, 0.0))

                Dim kriO As KrigingMethodOptions = New KrigingMethodOptions()
                Dim surfOptions As SurfacePointOutputOptions = New SurfacePointOutputOptions()
                surfOptions.OutputRegions = {p3dcol}
                ' Fixed at 100 random points, matching AgkSmKgg.
                surfOptions.RandomPointsNumber = 100

                ' The same model value, 2 to the 11th, as in AgkSmKgg.
                kriO.SemivariogramModel = 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2 * 2
                kriO.SampleVertices = surf.GetVerticesInsideBorder(p3dcol)
                kriO.SampleVertices = surf.Vertices

                surf.SmoothSurfaceByKriging(kriO, surfOptions)
                ' The surface is rebuilt after kriging so the result is in place before the
                ' commit.
                surf.Rebuild()
            Else
                ed.WriteMessage(I18n.TXT("@cmd_string64"))
            End If
            tran.Commit()
        Catch ex As System.Exception
            ' Any exception is reported with the @cmd_string29 prefix, and the abort discards the
            ' smoothing and rebuild.
            ed.WriteMessage(I18n.TXT("@cmd_string29") & ex.Message)
            tran.Abort()
        End Try
    End Sub

End Class
