' Civil 3D commands for TIN surfaces: writing a surface's statistics to a text file, sampling
' surface elevations for points read from a file, importing a shapefile through the Map importer,
' building an elevation-band thematic surface from a point file, and building a surface from
' selected lightweight polylines used as contours. Most commands open one transaction on the
' active drawing, commit it only on the success path and abort it in their Catch, so a failure
' leaves nothing from that transaction in the drawing. Point data moves through fixed text files
' of semicolon-separated x;y;z lines. AgkTema and AgkXlim both edit the shared surface style named
' TERRENO, so each command overwrites display settings the other made, for every surface using
' that style.
Imports System.Text
Imports Autodesk.AutoCAD.Runtime

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry            ' For Point3d
Imports Autodesk.Civil.ApplicationServices   ' For CivilDocument
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports acAp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Imports Civil = Autodesk.Civil
Imports CivApp = Autodesk.Civil.ApplicationServices
Imports CivDb = Autodesk.Civil.DatabaseServices
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices
Imports AcadDb = Autodesk.AutoCAD.DatabaseServices
Imports AcadGe = Autodesk.AutoCAD.Geometry
Imports AcadEd = Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.AutoCAD.Colors.Color
Imports AGK_Translation_Loader

Partial Public Class Comandos

#Region "Rel Mapa"

    ''' <summary>
    ''' Writes a status flag of 0 to a fixed data file before doing any work. After all values are
    ''' read, it rewrites the file with 1 followed by mean elevation, 2D area and the sum of vertex
    ''' elevations. A reader of the file therefore sees 0 whenever the command stops early or fails.
    ''' </summary>
    <CommandMethod("AGKRELMAPA")>
    Public Sub Agk_Rel_Mapa()
        Dim acDoc As Document = acAp.DocumentManager.MdiActiveDocument
        Dim acCurEd As Editor = acDoc.Editor
        Dim acCurDb As Database = acDoc.Database
        ' The file is overwritten (append is False) using the system default encoding. The 0 flag
        ' is written and closed outside the transaction, so it stays even if everything below
        ' aborts.
        Dim reader As System.IO.StreamWriter = New System.IO.StreamWriter("c:\teltano\agrocad\data\relmap.txt", False, Encoding.Default)
        reader.WriteLine("0")
        reader.Close()
        Using tr As Transaction = acDoc.Database.TransactionManager.StartTransaction
            Try
                Dim mso As PromptStringOptions = New PromptStringOptions(vbLf & "Handle: ")
                mso.AllowSpaces = False
                ' The typed handle is parsed as hexadecimal, so "2A3F" gives 10815. Text that is
                ' not valid hex throws a FormatException, which the Catch below reports.
                Dim hl As Long = Convert.ToInt64(acDoc.Editor.GetString(mso).StringResult, 16)
                Dim hand As Handle = New Handle(hl)
                Dim acMapId As ObjectId
                ' False means nothing is created for an unknown handle; the result is compared
                ' with Null just below.
                acMapId = acCurDb.GetObjectId(False, hand, 0)
                If acMapId = ObjectId.Null Then
                    acCurEd.WriteMessage(vbLf & "No map was selected.")
                    ' Leaving here skips Commit, so disposing the transaction discards it, and the
                    ' data file keeps its 0 flag.
                    Exit Sub
                End If
                Dim acCurDwg As CivilDocument = CivilApplication.ActiveDocument
                ' If the handle names something other than a TIN surface, TryCast yields Nothing
                ' and the first property call below throws into the Catch.
                Dim surface As TinSurface = TryCast(acMapId.GetObject(OpenMode.ForRead), TinSurface)

                Dim dMean As Double
                Dim dArea As Double
                Dim dAltitude As Double
                dMean = surface.GetGeneralProperties().MeanElevation
                dArea = surface.GetTerrainProperties().SurfaceArea2D
                dAltitude = 0
                ' Coordinate(2) is the Z value, and dAltitude is a plain sum rather than an
                ' average: vertices at 10, 12 and 14 give 36.
                For Each oVert As TinSurfaceVertex In surface.Vertices
                    dAltitude += oVert.Location.Coordinate(2)
                Next


                ' Numbers are written with ToString under the current culture, so the decimal
                ' separator follows the machine's regional settings and readers must parse with
                ' the same culture.
                Dim writer As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("c:\teltano\agrocad\data\relmap.txt", False, Encoding.Default)
                writer.WriteLine("1")
                writer.WriteLine(dMean.ToString)
                writer.WriteLine(dArea.ToString)
                writer.WriteLine(dAltitude.ToString)
                writer.Close()


                ' Nothing in the drawing was modified, so this commit only closes the read
                ' transaction.
                tr.Commit()
            Catch ex As System.Exception
                acCurEd.WriteMessage("Failed to create volume surface: {0}", _
                                        ex.Message)
                tr.Abort()
            End Try
        End Using

    End Sub
#End Region

    ''' <summary>
    ''' Prompts for one entity, accepting only objects whose class is exactly TinSurface (the True
    ''' argument), and returns its id. On cancel or any other non-OK status it returns
    ''' ObjectId.Null, so callers must test for Null.
    ''' </summary>
    Private Function promptForTinSurface() As ObjectId
        Dim acCurDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurEd As Editor = acCurDoc.Editor
        Dim pmtObjOpts_ As New PromptEntityOptions(vbLf + I18n.TXT("@cmd_string6"))
        pmtObjOpts_.SetRejectMessage(vbLf + I18n.TXT("@cmd_string43"))
        pmtObjOpts_.AddAllowedClass(GetType(TinSurface), True)
        Dim pmtObjRes_ As PromptEntityResult = acCurEd.GetEntity(pmtObjOpts_)
        If (PromptStatus.OK = pmtObjRes_.Status) Then
            promptForTinSurface = pmtObjRes_.ObjectId
        Else
            promptForTinSurface = ObjectId.Null
        End If
    End Function

    ''' <summary>
    ''' This returns True when the point lies on the surface. FindElevationAtXY throws
    ''' outside the surface, and that case returns False. Callers test the result as a Boolean, so
    ''' any point on the surface counts as inside, whatever its elevation.
    ''' </summary>
    Public Function taDentro(ByVal oSurface As TinSurface, ByVal ponto As Point2d)
        Try
            oSurface.FindElevationAtXY(ponto.X, ponto.Y)
            taDentro = True
        Catch
            taDentro = False
        End Try

    End Function

    ''' <summary>
    ''' Reads x;y;z lines from a fixed input file. For each point lying on the first surface in the
    ''' drawing, it appends x;y;z;grid to an output file, where grid is the surface elevation at
    ''' that XY. Points off the surface are dropped without a message. For example, input 100;200;5
    ''' over a surface at elevation 7.3 writes 100;200;5;7.3.
    ''' </summary>
    <CommandMethod("AgkRecob")>
    Public Sub AgkRecob()

        ' Create a Civil document object. Note that you can also use
        ' TypeOf Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument ..., but using 
        ' the Civil document object provides additional members.

        Dim civilDoc As CivilDocument = CivApp.CivilApplication.ActiveDocument
        Dim ed As Document = acAp.DocumentManager.MdiActiveDocument

        ' 2. Start a transaction
        Using tr As Transaction = _
        acAp.DocumentManager.MdiActiveDocument.Database.
        TransactionManager.StartTransaction()

        ' 3. Obtain the Editor for outputting commandline info
        Dim ed1 As Editor = ed.Editor

        ' Only the first surface id from the Civil document is used. If that surface is not a TIN,
        ' DirectCast throws and the Catch aborts before any file is opened.
        Try

            ' 4. Get the civil objects from the civil document
            Dim objIDs As ObjectIdCollection = civilDoc.GetSurfaceIds

            ' 5. If a surface is found, the first one is used
            If objIDs.Count > 0 Then

                ' Open the first surface.
                Dim sObjId As ObjectId = objIDs.Item(0)

                ' Open the surface for write
                Dim surface As TinSurface = _
                DirectCast(sObjId.GetObject(OpenMode.ForWrite), TinSurface)

                ' Obtain the surface properties.
                Dim sProps As TinSurfaceGeneral = surface.GetGeneralProperties()

                ' The Using blocks close both files even when a parse or lookup throws; the
                ' explicit Close calls below only close them earlier.
                Using reader = System.IO.File.OpenText("f:\fall line\\fall.txt")

                ' True opens the output for appending, so repeated runs accumulate lines instead
                ' of replacing them.
                Using writer As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("f:\fall line\\raise.txt", True)
                While reader.Peek <> -1
                    ' Each line needs at least three semicolon-separated fields. Fewer raise
                    ' IndexOutOfRangeException, which ends the whole run in the outer Catch with
                    ' the transaction aborted.
                    Dim lst As String() = reader.ReadLine.Split(";")

                    ' Implicit String-to-Double conversion uses the current culture, so
                    ' non-numeric text or a mismatched decimal separator throws and aborts the
                    ' run.
                    Dim x As Double = lst(0)
                    Dim y As Double = lst(1)
                    Dim z As Double = lst(2)

                    Dim grid As Double

                    ' taDentro looks up the elevation once only to see whether it throws, and the
                    ' value is fetched again here. This order keeps a point outside the surface
                    ' from reaching the outer Catch and stopping the loop.
                    If taDentro(surface, New Point2d(x, y)) Then
                        grid = surface.FindElevationAtXY(x, y)
                        writer.WriteLine(x & ";" & y & ";" & z & ";" & grid)
                    End If
                End While
                reader.Close()
                writer.Close()
                End Using
                End Using

            Else
                ' Reached when the drawing has no surfaces; the transaction is still committed
                ' with nothing changed.
                ed1.WriteMessage(I18n.TXT("@cmd_string64"))
            End If

            tr.Commit()

        Catch ex As System.Exception
            ed1.WriteMessage(ex.Message)
            tr.Abort()
        End Try
        End Using

    End Sub

    ''' <summary>
    ''' Imports one fixed shapefile through the Map importer, with polygons set to become closed
    ''' polylines. Import is switched on explicitly only for the first input layer the importer
    ''' exposes; other layers keep whatever state the importer gives them.
    ''' </summary>
    <CommandMethod("ImpShp")>
    Public Sub ImpShp()
        Dim ed As Editor = acAp.DocumentManager.MdiActiveDocument.Editor
        Try

            'Inicializa o importador com as opções necessárias
            Dim importer As Autodesk.Gis.Map.ImportExport.Importer = Autodesk.Gis.Map.HostMapApplicationServices.Application.Importer
            ' The input layers enumerated below come from the source opened by this Init call, so
            ' it must run first.
            importer.Init("SHP", "f:\coverage.shp")

            'Configura opções
            importer.ImportPolygonsAsClosedPolylines = True '/True por padrão
            importer.AuditClassifiedAfterImport = False  '/False por padrão
            ' First throws when the importer exposes no input layers. That exception is not a
            ' MapImportExportException, so this Catch does not handle it.
            Dim currentlayer As Autodesk.Gis.Map.ImportExport.InputLayer = importer.Cast(Of Autodesk.Gis.Map.ImportExport.InputLayer)().First()
            currentlayer.ImportFromInputLayerOn = True '/True por padrão

            'Executa importação
            importer.Import(True) '/ True por padrão é convertido em Polilinha, False por padrão
        Catch ex As Autodesk.Gis.Map.MapImportExportException
            ' Only the Map error code is shown, not the exception's message text.
            ed.WriteMessage("Erro = " & ex.ErrorCode)
        End Try
    End Sub

    'classifica em faixas e gera temático
    <CommandMethod("AgkTema")>
    Public Sub temanalise()
        ' Create a Civil document object. Note that you can also use
        ' TypeOf acAp.DocumentManager.MdiActiveDocument ..., but using 
        ' the Civil document object provides additional members.
        Dim acCivDoc As CivilDocument = CivApp.CivilApplication.ActiveDocument
        Dim acDoc As Document = acAp.DocumentManager.MdiActiveDocument
        Dim acCurEd As Editor = acDoc.Editor
        Dim acCurDb As Database = acDoc.Database

        ' Everything depends on the TERRENO style already existing; without it, only a message is
        ' written and no transaction starts. Otherwise the command builds a new TIN from x;y;z
        ' points in a fixed file, divides its elevations into bands for elevation analysis, and
        ' switches the style to show elevations while hiding triangles, border, contours and other
        ' analyses in plan.
        If acCivDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
            ' 2. Start a transaction

            Using acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()

                Try

                    Dim profileObjectType(0) As Autodesk.AutoCAD.DatabaseServices.TypedValue
                    profileObjectType.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(0, "POINT"), 0)

                    ' Create a new surface in the drawing
                    Dim sName As String = "Temático"
                    Dim sStyleId As ObjectId = acCivDoc.Styles.SurfaceStyles.Item("TERRENO")
                    ' A new surface with the same name is created on every run. The Abort in the
                    ' Catch removes it again if any later step fails.
                    Dim sOutputId As ObjectId = Autodesk.Civil.DatabaseServices.TinSurface.Create(sName, sStyleId)
                    Dim outSurface As TinSurface = DirectCast(sOutputId.GetObject(OpenMode.ForWrite), TinSurface)
                    Dim ptCollection As New Point3dCollection
                    ' retreive pontos;
                    Try

                        Using sr As New System.IO.StreamReader("c:\teltano\agrocad\data\info.tmk")
                            Dim line As String = sr.ReadLine
                            ' Comparing a String with Nothing in Visual Basic treats Nothing as an
                            ' empty string. The loop therefore stops at end of file and also at
                            ' the first blank line, and points after a blank line are ignored.
                            Do While line <> Nothing
                                Dim s() As String = line.Split(";")
                                ' Fields convert implicitly from String to Double under the
                                ' current culture. A malformed line raises a conversion exception
                                ' that the inner Catch does not handle, since it only takes
                                ' AutoCAD runtime exceptions, so the exception reaches the outer
                                ' Catch and aborts.
                                ptCollection.Add(New AcadGe.Point3d(s(0), s(1), s(2)))
                                line = sr.ReadLine
                            Loop
                        End Using
                    Catch sEcxe As Autodesk.AutoCAD.Runtime.Exception
                        ' These messages go to the console, not the command line. Processing then
                        ' continues with whatever points were read before the error.
                        Console.WriteLine("Erro de transferência de dados")
                        Console.WriteLine(sEcxe.Message)
                    End Try
                    If ptCollection.Count > 0 Then
                        If outSurface.Vertices.Count > 0 Then
                            ' Clearing first ensures the surface holds only the points read from
                            ' the file.
                            outSurface.DeleteVertices(outSurface.Vertices)
                        End If
                        'Criação da pontos da superfície
                        outSurface.AddVertices(ptCollection)
                        Dim maxElevation As Double = outSurface.GetGeneralProperties().MaximumElevation
                        Dim minElevation As Double = outSurface.GetGeneralProperties().MinimumElevation
                        Dim meanElevation As Double = outSurface.GetGeneralProperties().MeanElevation
                        ' Band count is the integer square root of the point count, clamped to 1
                        ' through 50. For example, 400 points give 20 bands, and 3,000 points give
                        ' trunc(54.77) = 54, which is reduced to 50.
                        Dim nBands As Integer = CInt(Math.Truncate(Math.Sqrt(outSurface.GetGeneralProperties().NumberOfPoints)))

                        If nBands = 0 Then
                            nBands = 1
                        ElseIf nBands > 50 Then
                            nBands = 50
                        End If
                        ' The elevation range divided by the band count, truncated to whole units:
                        ' a range of 37.8 over 20 bands gives 1.89, truncated to 1.
                        Dim bandInterval As Double = Math.Truncate((maxElevation - minElevation) / nBands)

                        If nBands <= 50 Then
                            Dim receiveSurface As TinSurface = DirectCast(sOutputId.GetObject(OpenMode.ForWrite), TinSurface)
                            receiveSurface.Analysis.GetElevationData()
                            ' Elevation regions are computed for nBands bands and written back as
                            ' the surface's elevation analysis data. The Elevations display
                            ' enabled below is what shows these bands in plan.
                            Dim surfaceAnalysisData As SurfaceAnalysisElevationData() = CalculateElevationRegions(receiveSurface, nBands, 150)
                            receiveSurface.Analysis.SetElevationData(surfaceAnalysisData)

                            If acCivDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                                ' TERRENO is shared, so these visibility changes reach every
                                ' surface using it. AgkXlim turns Elevations off again and
                                ' contours on, so whichever command ran last decides how the style
                                ' looks.
                                Dim surfaceStyle As SurfaceStyle = DirectCast(acCivDoc.Styles.SurfaceStyles.Item("TERRENO").GetObject(OpenMode.ForWrite), SurfaceStyle)

                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = True
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False
                                surfaceStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.Triangles).Visible = True


                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Border).Visible = False

                                surfaceStyle.BoundaryStyle.DisplayExteriorBoundaries = True
                                surfaceStyle.BoundaryStyle.DisplayInteriorBoundaries = False

                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False

                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = True
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = False
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                                surfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False

                            End If

                            ' The surface is rebuilt after the analysis and style changes and
                            ' before the commit, so the committed surface reflects them.
                            receiveSurface.Rebuild()
                            acTrans.Commit()
                        Else
                            MsgBox("São permitidas no máximo 50 faixas de elevação.")
                        End If
                    Else
                        ' No points were read. The transaction is neither committed nor aborted
                        ' here, so disposing it at End Using discards the empty surface.
                        MsgBox("É necessário selecionar pontos válidos")
                    End If


                Catch ex As System.Exception
                    acCurEd.WriteMessage("Não foi possível classificar a superfície em faixas de elevação: {0}", _
                        ex.Message)
                    acTrans.Abort()
                End Try
            End Using
        Else
            acCurEd.WriteMessage("O estilo da superfície que o AgroCAD utiliza não está disponível neste projeto.")
        End If

    End Sub
    ''' <summary>
    ''' For each triangle of the first surface in the drawing, drops a waterdrop from the point
    ''' getTriangleCentroid returns for that triangle and collects the created 3D polyline ids. Each
    ''' drop's ids then go through calculateLongestWaterDrop and filterSinks to markSinks.
    ''' Everything runs in one transaction that is committed only if every triangle succeeds.
    ''' </summary>
    Public Sub AgkSChu_old()

        ' Create a Civil document object. Note that you can also use
        ' TypeOf acAp.DocumentManager.MdiActiveDocument ..., but using 
        ' the Civil document object provides additional members.
        Dim acCivDoc As CivilDocument = CivApp.CivilApplication.ActiveDocument
        Dim acDoc As Document = acAp.DocumentManager.MdiActiveDocument
        Dim acCurEd As Editor = acDoc.Editor
        Dim acCurDb As Database = acDoc.Database
        Using acTrans As Transaction = acAp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                ' 4. Get the civil objects from the civil document
                Dim objIDs As ObjectIdCollection = acCivDoc.GetSurfaceIds

                ' 5. If a surface is found, the first one is used
                If objIDs.Count > 0 Then

                    ' Open the first surface.
                    Dim sObjId As ObjectId = objIDs.Item(0)

                    ' Open the surface for write
                    Dim surface As TinSurface = _
                    DirectCast(sObjId.GetObject(OpenMode.ForWrite), TinSurface)

                    ' Obtain the surface properties.
                    Dim sProps As TinSurfaceGeneral = surface.GetGeneralProperties()

                    ' 6. We now start looping for the waterdrops
                    Dim waterDropList As AcadDb.ObjectIdCollection = _
                    New AcadDb.ObjectIdCollection

                    'get blockTable
                    Dim actualTable As AcadDb.BlockTable = _
                    acTrans.GetObject(acCurDb.BlockTableId, AcadDb.OpenMode.ForRead)

                    ' Get the block table record for model space.
                    '
                    'To create the waterdrop we will need a
                    'ObjectID for block table record: 
                    ' This will be drawn in the BTR ModelSpace
                    Dim modelSpaceObjId As ObjectId = _
                        actualTable(AcadDb.BlockTableRecord.ModelSpace)
                    Dim actualBlockTableRec As AcadDb.BlockTableRecord = _
                        acTrans.GetObject(modelSpaceObjId, AcadDb.OpenMode.ForWrite)
                    ' for every triangle


                    For Each triangle As CivDb.TinSurfaceTriangle In surface.Triangles
                        ' obtaining the call for the waterdrop
                        Dim triangleCenter As Point2d
                        triangleCenter = getTriangleCentroid(triangle)
                        ' There is one waterdrop call per triangle, so run time and the number of
                        ' created objects grow with the triangle count, all inside this
                        ' transaction.
                        Dim waterdrop As ObjectIdCollection = surface.Analysis.CreateWaterdrop(triangleCenter, Civil.WaterdropObjectType.Polyline3D)
                        ' Transfer the waterdrop to the final list
                        For Each wdrop As ObjectId In waterdrop
                            waterDropList.Add(wdrop)

                        Next

                        ' Mark the sinks of the longest path in this waterdrop

                        markSinks(acTrans, _
                                  filterSinks(waterdrop, _
                                              calculateLongestWaterDrop(waterdrop)))


                    Next


                Else
                    ' No surfaces were found; the commit below then changes nothing.
                    acCurEd.WriteMessage(I18n.TXT("@cmd_string64"))
                End If

                acTrans.Commit()

            Catch ex As System.Exception
                acCurEd.WriteMessage(I18n.TXT("@cmd_string29") & " {0}", _
                    ex.Message)
                acTrans.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Builds a new TIN surface from selected lightweight polylines used as contours and applies a
    ''' user-chosen maximum triangle length. It also sets up the TERRENO style for red and green
    ''' contour display, rebuilds the surface and extracts its plan border as drawing objects.
    ''' </summary>
    <CommandMethod("AgkXlim")>
    Public Sub XLim()
        Dim acDoc As Document = acAp.DocumentManager.MdiActiveDocument
        Dim acDocEd As Editor = acAp.DocumentManager.MdiActiveDocument.Editor
        Dim acCivDoc As CivilDocument = CivApp.CivilApplication.ActiveDocument


        ' Create a TypedValue array to define the filter criteria
        Dim acTypValAr(0) As TypedValue
        ' DxfCode.Start with LWPOLYLINE limits the selection to lightweight polylines; older 2D
        ' and 3D polylines are not picked up.
        acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 0)

        ' Assign the filter criteria to a SelectionFilter object
        Dim acSelFtr As SelectionFilter = New SelectionFilter(acTypValAr)

        Dim acCurDoc As Document = acAp.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acCurDoc.Database
        Dim acCurEd As Editor = acCurDoc.Editor

        ' 2. Start a transaction
        Using tr As Transaction = acCurDb.TransactionManager.StartTransaction
            Try

                ' =============================
                ' 3. Set up our command-line prompt
                ' Prompting the user is optional, but provides some form of 
                ' feedback to the end-user
                acCurEd.WriteMessage(I18n.TXT("@cmd_string46"))
                Dim pmtSSRes_ As PromptSelectionResult = acCurEd.GetSelection(acSelFtr)

                ' 4. If the prompt status was cancelled or an error, then
                ' cancel this command and return
                If (PromptStatus.OK <> pmtSSRes_.Status) Then
                    ' Exiting here disposes the transaction uncommitted, before any surface or
                    ' style has been created.
                    Exit Sub
                End If

                ' 6. Get the selected object IDs from the prompt results
                Dim objIds_ As ObjectId() = pmtSSRes_.Value.GetObjectIds

                ' 7. We're going to now specify a name
                ' to name our surface, which we're about to create in the next step
                Dim sName As String = I18n.TXT("@cmd_string47")

                ' 8. Create a new surface in the drawing, which we can 
                ' then assign contours to
                Dim sStyleId As ObjectId
                If acCivDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                    sStyleId = acCivDoc.Styles.SurfaceStyles.Item("TERRENO")
                Else
                    ' When TERRENO is missing, Add creates it with default settings, and the
                    ' assignments below then configure that new style.
                    sStyleId = acCivDoc.Styles.SurfaceStyles.Add("TERRENO")

                End If
                Dim oStyle As ObjectId
                ' After the branch above, oStyle and sStyleId both hold the TERRENO style id.
                oStyle = acCivDoc.Styles.SurfaceStyles.Item("TERRENO")
                ' Every run creates another surface under the same localized name.
                Dim sOutputId As ObjectId = Autodesk.Civil.DatabaseServices.TinSurface.Create(sName, oStyle)
                Dim outSurface As TinSurface = DirectCast(sOutputId.GetObject(OpenMode.ForWrite), TinSurface)

                ' Inside this branch, the selected polylines are added as contour data with fixed
                ' sampling and weeding arguments before the triangle-length option is set.
                If (Not acDoc Is Nothing) Then
                    ' Add the selected plines as contours

                    outSurface.ContoursDefinition.AddContours(New ObjectIdCollection(objIds_), 3.0, 3.0, 2, 4)
                    Dim opdLargura As New PromptDoubleOptions(vbLf & I18n.TXT("@cmd_string27"))
                    opdLargura.AllowNone = True
                    ' The prompt itself refuses zero and negative values, while AllowNone lets the
                    ' user just press Enter.
                    opdLargura.AllowZero = False
                    opdLargura.AllowNegative = False
                    ' 10. Obtain the maximum triangle length from the user command-line input
                    Dim larguraRes As PromptDoubleResult = acCurEd.GetDouble(opdLargura)
                    ' Only OK and None (Enter) continue. Cancel or an error returns without
                    ' committing, so the surface created above is discarded with the transaction.
                    If larguraRes.Status <> PromptStatus.OK AndAlso larguraRes.Status <> PromptStatus.None Then
                        Return
                    End If
                    ' Value is turned into text and back into a Double by implicit conversion.
                    ' After Enter it is 0, which the next test replaces with 15, so Enter gives 15
                    ' and typing 25 gives 25.
                    Dim larguraResultado_ As Double = larguraRes.Value.ToString

                    If (larguraResultado_ = 0) Then
                        larguraResultado_ = 15
                    End If
                    ' With this option on, the build leaves out triangles that have an edge longer
                    ' than this length, so long triangles are not built across gaps between
                    ' contours.
                    outSurface.BuildOptions.UseMaximumTriangleLength = True
                    outSurface.BuildOptions.MaximumTriangleLength = larguraResultado_

                    Dim StyleTin As SurfaceStyle = TryCast(sStyleId.GetObject(OpenMode.ForWrite), SurfaceStyle)

                    StyleTin.ContourStyle.SmoothContours = True
                    StyleTin.ContourStyle.SmoothingType = ContourSmoothingType.AddVertices
                    StyleTin.ContourStyle.SmoothingFactor = 10


                    ' Color scheme for major contours.
                    StyleTin.ContourStyle.MajorContourColorScheme = ColorSchemeType.RedToBlue

                    ' Fixed plan colors are set: major contours red and minor contours green, both
                    ' on layer 0.
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Color = Color.FromRgb(255, 0, 0)
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Layer = "0"

                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Color = Color.FromRgb(0, 255, 0)
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Layer = "0"

                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = True
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = True

                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False
                    ' Elevations display is turned off here, undoing what AgkTema turned on for
                    ' the same shared style.
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = False
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = False
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False
                    StyleTin.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False

                    ' The edited style is assigned before the rebuild, so the surface displays
                    ' with these settings.
                    outSurface.StyleId = sStyleId

                    ' Rebuild must come before ExtractBorder, since the border is traced from the
                    ' triangles built from the added contours.
                    outSurface.Rebuild()
                    acCurEd.Regen()


                    ' Extract the outer boundary.
                    outSurface.ExtractBorder(Civil.SurfaceExtractionSettingsType.Plan)
                    ' Commit is reached only inside the acDoc branch, so the surface, the style
                    ' changes and the extracted border are kept together or not at all.
                    tr.Commit()

                End If

            Catch ex As System.Exception
                acCurEd.WriteMessage(I18n.TXT("@cmd_string29") & " {0}", _
                    ex.Message)
                tr.Abort()
            End Try
        End Using

    End Sub

End Class
