' Provides four Civil 3D commands that recolour the first surface in the drawing by elevation or
' by slope and set the TERRENO surface style to show that analysis. Each command runs inside one
' transaction: it asks the user for a value where it needs one, builds an array of analysis bands,
' writes the array to the surface, sets the style's display components and commits. Any exception
' is written to the command line and the transaction is aborted. Slope bands come either from
' CalculateSlopeRegions, which splits the range up to twice the mean slope into equal steps, or
' from CustomSlopes, which reads breakpoints and colours from a text file. Slopes are fractions on
' the surface and percentages in prompts and in that file. Every command except AgkMec does
' nothing unless a surface style named TERRENO exists.
Imports System
Imports System.Linq
Imports System.IO
Imports System.Globalization


Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Windows

Imports Autodesk.Civil.Base
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.Settings
Imports Autodesk.Civil

Imports AGK_Translation_Loader

Partial Public Class Comandos

    ''' <summary>
    ''' AgkElv asks for a number of elevation bands, builds that many with CalculateElevationRegions
    ''' using 150 as the last argument, writes them to the surface, switches TERRENO to show
    ''' elevations and rebuilds the surface.
    ''' </summary>
    <CommandMethod("AgkElv")>
    Public Sub ElevAnalysis()

        Dim civDoc As CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Ed As Autodesk.AutoCAD.EditorInput.Editor = acDoc.Editor

        ' Without the TERRENO style the command ends silently, before any transaction is started.
        If (civDoc.Styles.SurfaceStyles.Contains("TERRENO")) Then
            Using Tx As Transaction = acDoc.Database.TransactionManager.StartTransaction

                Try

                    ' The prompt refuses an empty reply, zero and negative numbers, so any count
                    ' that reaches the check below is at least 1.
                    Dim pKeyOpt As New PromptIntegerOptions(vbLf + I18n.TXT("@cmd_string17"))
                    pKeyOpt.AllowNone = False
                    pKeyOpt.AllowZero = False
                    pKeyOpt.AllowNegative = False
                    Dim pKeyRes As PromptIntegerResult = Ed.GetInteger(pKeyOpt)

                    Dim elevIntervals As Integer = pKeyRes.Value.ToString
                    ' A count above 50 shows a message and changes nothing. The transaction is
                    ' never committed, so the Using block discards it when it is disposed.
                    If elevIntervals <= 50 Then
                        ' Only the first surface the document lists is used. If that object is not
                        ' a TIN surface, the implicit conversion throws and the handler below
                        ' aborts.
                        Dim surfId As ObjectId = civDoc.GetSurfaceIds()(0)
                        Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                        Dim eleData = surf.Analysis.GetElevationData()

                        Dim regions As SurfaceAnalysisElevationData() = CalculateElevationRegions(surf, elevIntervals, 150)
                        surf.Analysis.SetElevationData(regions)

                        If (civDoc.Styles.SurfaceStyles.Contains("TERRENO")) Then
                            Dim styleId As ObjectId = civDoc.Styles.SurfaceStyles.Item("TERRENO")
                            Dim terrainStyle As SurfaceStyle = styleId.GetObject(OpenMode.ForWrite)
                            ' These settings change the shared TERRENO style, so every surface
                            ' drawn with it now shows elevation bands in plan. Major contours are
                            ' hidden in plan but stay visible in the model display.
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = True
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False
                            terrainStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.MajorContour).Visible = True
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False

                            terrainStyle.BoundaryStyle.DisplayExteriorBoundaries = True
                            terrainStyle.BoundaryStyle.DisplayInteriorBoundaries = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Gridded).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = True
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False
                        End If

                        ' Rebuild runs before Commit and inside the Try, so if it fails, the new
                        ' bands and style changes are aborted along with it.
                        surf.Rebuild()

                        Tx.Commit()
                    Else
                        MsgBox(I18n.TXT("@cmd_string18"))
                    End If


                Catch ex As System.Exception
                    ' The error text is a translated prefix followed by the exception message.
                    ' Abort rolls back the surface and style edits made so far.
                    Ed.WriteMessage(I18n.TXT("@cmd_string19") + " {0}", ex.Message)
                    Tx.Abort()
                End Try


            End Using

        End If

    End Sub

    ''' <summary>
    ''' AgkMec colours the first surface in two slope bands, green below a percentage the user gives
    ''' and red above it. It defaults to 12 percent.
    ''' </summary>
    <CommandMethod("AgkMec")>
    Public Sub TemaMecaniz()

        Dim civDoc As CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Ed As Autodesk.AutoCAD.EditorInput.Editor = acDoc.Editor
        Using Tx As Transaction = acDoc.Database.TransactionManager.StartTransaction

            Try
                Dim pKeyOpt As New PromptIntegerOptions(vbLf + I18n.TXT("@cmd_string20"))
                pKeyOpt.AllowNone = True
                pKeyOpt.AllowZero = False
                pKeyOpt.AllowNegative = False
                Dim pKeyRes As PromptIntegerResult = Ed.GetInteger(pKeyOpt)
                ' Cancelling ends the command, and the uncommitted transaction is discarded on
                ' disposal. An empty reply (None) continues and uses the default below.
                If pKeyRes.Status <> PromptStatus.OK AndAlso pKeyRes.Status <> PromptStatus.None Then
                    Return
                End If

                Dim maxSlope As Integer = pKeyRes.Value.ToString
                ' Zero is refused at the prompt, so a zero here comes from a reply that carries no
                ' value. The default limit is then 12 percent.
                If maxSlope = 0 Then
                    maxSlope = 12
                End If

                Dim surfId As ObjectId = civDoc.GetSurfaceIds()(0)
                Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)

                Dim prop As TerrainSurfaceProperties = surf.GetTerrainProperties()

                ' The upper bound is 1, so the array holds exactly two bands, at indices 0 and 1.
                Dim analysisData(1) As SurfaceAnalysisSlopeData
                ' The percentage becomes a fraction. For example, 12 gives a split at 0.12: slopes
                ' from the surface minimum to 0.12 are ACI 3 (green), and slopes from 0.12 to the
                ' surface maximum are ACI 1 (red).
                analysisData(0) = New SurfaceAnalysisSlopeData(prop.MinimumGradeOrSlope, maxSlope / 100.0, Color.FromColorIndex(ColorMethod.ByAci, 3))
                analysisData(1) = New SurfaceAnalysisSlopeData(maxSlope / 100.0, prop.MaximumGradeOrSlope, Color.FromColorIndex(ColorMethod.ByAci, 1))

                Dim sscd = surf.Analysis.GetSlopeData()
                surf.Analysis.SetSlopeData(analysisData)

                ' Unlike the other commands, this one does not require TERRENO up front. The slope
                ' bands are written even when the style is missing, and only the style update is
                ' skipped. This command does not call Rebuild.
                If civDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                    Dim styleId As ObjectId = civDoc.Styles.SurfaceStyles.Item("TERRENO")
                    Dim terrainStyle As SurfaceStyle = styleId.GetObject(OpenMode.ForWrite)
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = True
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False
                    terrainStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.MajorContour).Visible = True
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False

                    terrainStyle.BoundaryStyle.DisplayExteriorBoundaries = True
                    terrainStyle.BoundaryStyle.DisplayInteriorBoundaries = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Gridded).Visible = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = True
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                    terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False
                End If

                Tx.Commit()
            Catch ex As System.Exception
                Ed.WriteMessage(I18n.TXT("@cmd_string21") + " {0}", ex.Message)
                Tx.Abort()
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Builds steps equal slope bands from the surface minimum up to twice the mean slope, then
    ''' adds one more band from there to the maximum. The result has steps + 1 entries.
    ''' </summary>
    Private Function CalculateSlopeRegions(ByVal surface As TinSurface, ByVal steps As Integer, ByVal startColor As Short) As SurfaceAnalysisSlopeData()
        Dim minSlope As Double = surface.GetTerrainProperties().MinimumGradeOrSlope
        ' Example: a minimum of 0.0, a mean of 0.05 and 4 steps give (0.1 - 0.0) / 4 = 0.025 per
        ' band. The bands are 0–0.025, 0.025–0.05, 0.05–0.075 and 0.075–0.1, and the last band
        ' runs from 0.1 to the maximum.
        Dim slopeStep As Double = (surface.GetTerrainProperties().MeanGradeOrSlope * 2 - minSlope) / steps

        ' In VB the bound is the upper index, so this allocates steps + 1 slots. The extra slot is
        ' for the closing band added after the loop.
        Dim regions As SurfaceAnalysisSlopeData() = New SurfaceAnalysisSlopeData(steps) {}

        Dim idx As Integer = 0

        While idx < steps
            ' Colours advance by two ACI indexes per band, starting at 100. With at most 50 steps
            ' from the caller, the highest colour is 100 + 49 × 2 = 198.
            Dim regionColor = Color.FromColorIndex(ColorMethod.ByAci, CShort(100 + idx * 2))

            regions(idx) = New SurfaceAnalysisSlopeData(minSlope + slopeStep * idx, minSlope + slopeStep * (idx + 1), regionColor)
            idx += 1
        End While

        ' After the loop idx equals steps, so this band starts at minSlope + slopeStep × steps,
        ' which is twice the mean, and runs to the surface maximum in ACI 1.
        Dim myColor = Color.FromColorIndex(ColorMethod.ByAci, 1)
        regions(idx) = New SurfaceAnalysisSlopeData(minSlope + slopeStep * idx, surface.GetTerrainProperties().MaximumGradeOrSlope, myColor)

        Return regions
    End Function

    ''' <summary>
    ''' Reads slope bands from the configuration file and widens its first and last breakpoints so
    ''' the bands cover the surface's own minimum and maximum slope.
    ''' </summary>
    Private Function CustomSlopes(surface As TinSurface) As SurfaceAnalysisSlopeData()

        Try
            Using headerStream As StreamReader = My.Computer.FileSystem.OpenTextFileReader("C:\\teltano\\agrocad\\config\\DEFAULT_SLOPES.TXT")
            ' The surface reports slopes as fractions and the file holds percentages, so the
            ' comparisons below multiply by 100 and the bands divide by 100.
            Dim minloaded As Double = surface.GetTerrainProperties().MinimumGradeOrSlope
            Dim maxloaded As Double = surface.GetTerrainProperties().MaximumGradeOrSlope

            ' The file holds two comma-separated lines: slope breakpoints in percent in
            ' ascending order, then ACI colour indexes, one per band. Numbers are read with
            ' the invariant culture.
            Dim elevationsLine As String = headerStream.ReadLine()
            Dim colorsLine As String = headerStream.ReadLine()
            Dim elevations As String() = elevationsLine.Split(New Char() {","c})
            Dim colors As String() = colorsLine.Split(New Char() {","c})

            ' If the surface minimum is below the first file breakpoint, that minimum in percent
            ' is added as a new first breakpoint, so the flattest slopes still fall in a band.
            If minloaded * 100 < Convert.ToDouble(elevations(0), CultureInfo.InvariantCulture) Then
                elevationsLine = (minloaded * 100).ToString(CultureInfo.InvariantCulture) + "," + elevationsLine
            End If

            ' Likewise, a surface maximum above the last breakpoint is added as a new last
            ' breakpoint.
            If maxloaded * 100 > Convert.ToDouble(elevations.Last, CultureInfo.InvariantCulture) Then
                elevationsLine = elevationsLine + "," + (maxloaded * 100).ToString(CultureInfo.InvariantCulture)
            End If

            elevations = elevationsLine.Split(New Char() {","c})
            colors = colorsLine.Split(New Char() {","c})

            ' The array has one band fewer than the number of breakpoints, because each band spans
            ' two neighbouring breakpoints.
            Dim regive = New SurfaceAnalysisSlopeData(elevations.Length - 2) {}

            ' Example: breakpoints "2,5,10", colours "3,2,1,6", a surface minimum of 0.005 and a
            ' maximum of 0.3. The breakpoints become 0.5,2,5,10,30, which gives four bands:
            ' 0.005–0.02 in ACI 3, 0.02–0.05 in ACI 2, 0.05–0.10 in ACI 1 and 0.10–0.30 in ACI 6.
            For i As Integer = 0 To elevations.Length - 2
                ' The colours line is indexed by band, so it needs at least as many entries as
                ' there are bands after widening. Otherwise the index is out of range and the
                ' exception reaches the caller's handler.
                Dim regionColor = Color.FromColorIndex(ColorMethod.ByAci, Convert.ToInt16(colors(i)))
                regive(i) = New SurfaceAnalysisSlopeData(Convert.ToDouble(elevations(i), CultureInfo.InvariantCulture) / 100, Convert.ToDouble(elevations(i + 1), CultureInfo.InvariantCulture) / 100, regionColor)
            Next

            Return regive
            End Using

        Catch acex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are turned into an empty band array here. File and
            ' number-format errors pass up to the calling command's handler, which aborts its
            ' transaction.
            Return New SurfaceAnalysisSlopeData(-1) {}
        End Try
    End Function

    ''' <summary>
    ''' AgkQSlo applies slope bands to the first surface. An empty reply loads the bands from the
    ''' configuration file, and a count from 1 to 50 builds that many equal bands. TERRENO is then
    ''' switched to show slopes.
    ''' </summary>
    <CommandMethod("AgkQSlo")>
    Public Sub SlopeAnalysis()

        ' command name "AgkQSlo"
        Dim civDoc As CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Ed As Autodesk.AutoCAD.EditorInput.Editor = acDoc.Editor

        If (civDoc.Styles.SurfaceStyles.Contains("TERRENO")) Then
            Using Tx As Transaction = acDoc.Database.TransactionManager.StartTransaction
                Try
                    Dim pKeyOpt As New PromptIntegerOptions(vbLf + I18n.TXT("@cmd_string22"))
                    pKeyOpt.AllowNone = True
                    pKeyOpt.AllowZero = False
                    pKeyOpt.AllowNegative = False
                    Dim pKeyRes As PromptIntegerResult = Ed.GetInteger(pKeyOpt)
                    ' Cancelling returns here, and the Using block discards the uncommitted
                    ' transaction.
                    If pKeyRes.Status <> PromptStatus.OK AndAlso pKeyRes.Status <> PromptStatus.None Then
                        Return
                    End If

                    Dim slopeIntervals As Integer = pKeyRes.Value

                    ' Zero cannot be typed because AllowZero is False, so this branch is taken
                    ' after an empty reply and uses the file-based bands.
                    If slopeIntervals = 0 Then
                        Dim surfId As ObjectId = civDoc.GetSurfaceIds()(0)
                        Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)

                        Dim analysisData As SurfaceAnalysisSlopeData()

                        analysisData = surf.Analysis.GetSlopeData()

                        ' If CustomSlopes hits an AutoCAD exception, it returns an empty array,
                        ' and that empty set of bands is what gets written.
                        Dim regions As SurfaceAnalysisSlopeData() = CustomSlopes(surf)
                        surf.Analysis.SetSlopeData(regions)

                        If civDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                            Dim styleId As ObjectId = civDoc.Styles.SurfaceStyles.Item("TERRENO")
                            Dim terrainStyle As SurfaceStyle = styleId.GetObject(OpenMode.ForWrite)
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = True
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False
                            terrainStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.MajorContour).Visible = True
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False

                            terrainStyle.BoundaryStyle.DisplayExteriorBoundaries = True
                            terrainStyle.BoundaryStyle.DisplayInteriorBoundaries = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Gridded).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = True
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False
                        End If

                    Else

                        Dim elevIntervals As Integer = pKeyRes.Value.ToString
                        ' The limit of 50 matches the elevation command. For larger counts a
                        ' message is shown and the surface is left as it was.
                        If elevIntervals <= 50 Then
                            Dim surfId As ObjectId = civDoc.GetSurfaceIds()(0)
                            Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                            Dim analysisData = surf.Analysis.GetSlopeData()

                            ' The count becomes steps, so the surface receives elevIntervals + 1
                            ' bands, the last one running from twice the mean slope to the
                            ' maximum.
                            Dim regions As SurfaceAnalysisSlopeData() = CalculateSlopeRegions(surf, elevIntervals, 100)
                            surf.Analysis.SetSlopeData(regions)

                            If (civDoc.Styles.SurfaceStyles.Contains("TERRENO")) Then
                                Dim styleId As ObjectId = civDoc.Styles.SurfaceStyles.Item("TERRENO")
                                Dim terrainStyle As SurfaceStyle = styleId.GetObject(OpenMode.ForWrite)
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = True
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False
                                terrainStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.MajorContour).Visible = True
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False

                                terrainStyle.BoundaryStyle.DisplayExteriorBoundaries = True
                                terrainStyle.BoundaryStyle.DisplayInteriorBoundaries = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Gridded).Visible = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = True
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False

                            End If
                        Else
                            MsgBox(I18n.TXT("@cmd_string23"))
                        End If
                    End If
                    ' Commit is reached by every branch that does not throw, including the branch
                    ' for a count above 50, where nothing has been changed.
                    Tx.Commit()
                Catch ex As System.Exception
                    Ed.WriteMessage(I18n.TXT("@cmd_string24") + " {0}", ex.Message)
                    Tx.Abort()
                End Try


            End Using

        End If

    End Sub

    ''' <summary>
    ''' AgkArrows writes the file-based slope bands to the first surface and toggles slope arrows in
    ''' the TERRENO style. Showing them asks for an arrow scale, and hiding them asks for nothing.
    ''' </summary>
    <CommandMethod("AgkArrows")>
    Public Sub ShowArrows()

        Dim civDoc As CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Ed As Autodesk.AutoCAD.EditorInput.Editor = acDoc.Editor

        If (civDoc.Styles.SurfaceStyles.Contains("TERRENO")) Then
            Using Tx As Transaction = acDoc.Database.TransactionManager.StartTransaction
                Try

                    Dim surfId As ObjectId = civDoc.GetSurfaceIds()(0)
                    Dim surf As TinSurface = surfId.GetObject(OpenMode.ForWrite)
                    Dim analysisData = surf.Analysis.GetSlopeData()

                    ' The slope bands are replaced on every run, including a run that only hides
                    ' the arrows.
                    Dim regions As SurfaceAnalysisSlopeData() = CustomSlopes(surf)
                    surf.Analysis.SetSlopeData(regions)

                    If civDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                        Dim tId = civDoc.Styles.SurfaceStyles.Item("TERRENO")
                        Dim terrainStyle As SurfaceStyle = tId.GetObject(OpenMode.ForWrite)

                        ' The plan visibility of slope arrows is the toggle state. Hidden arrows
                        ' lead to a scale prompt, and visible arrows are simply hidden.
                        If terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False Then

                            Dim pDistOptions As New PromptDistanceOptions(vbLf + I18n.TXT("@cmd_string80"))
                            Dim resdist As Double = Ed.GetDistance(pDistOptions).Value
                            ' A zero distance leaves the arrows hidden, but the slope bands
                            ' written above are still committed.
                            If resdist <> 0 Then
                                Dim arrowLen As Double = resdist.ToString
                                ' The distance the user picks or types becomes the style's arrow
                                ' scale. This affects every surface drawn with TERRENO.
                                terrainStyle.SlopeArrowStyle.ArrowScale = arrowLen
                                terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = True
                            End If
                        Else
                            terrainStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                        End If

                    End If
                    ' One commit saves both the band change and the arrow toggle. An exception
                    ' anywhere above aborts both.
                    Tx.Commit()

                Catch ex As System.Exception
                    Ed.WriteMessage("{0}", ex.Message)
                    Tx.Abort()
                End Try
            End Using
        End If
    End Sub
End Class
