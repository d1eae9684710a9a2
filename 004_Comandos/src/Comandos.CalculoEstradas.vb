Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Document = Autodesk.AutoCAD.ApplicationServices.Document
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutodeskCustomization

Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.ObjectData

Imports System.IO

Imports AGK_Translation_Loader
Imports System.Runtime.InteropServices
Imports AeccDbMgd


Partial Public Class Comandos

#Region "COMANDOS KIT CALCULO ESTRADAS"
    <CommandMethod("AgkAcAg")> _
Public Sub AgkAcAg()

        ' Retrieve the current Civil 3D document 
        Dim oDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        ' This transaction is not in a Using block. Every path through the Try must end in Commit
        ' or Abort.
        Dim tr = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        ' Get the Civil 3D document editor 
        Dim oEditor As Editor = acDoc.Editor
        Try
            ' Open the first surface in the current drawing for write 
            ' Check for at least one surface in the Surfaces collection 
            Dim ssCol As ObjectIdCollection = oDoc.GetSurfaceIds()
            ' Only the first surface returned by GetSurfaceIds is simplified.
            If (ssCol.Count > 0) Then
                Dim ssId As ObjectId = ssCol(0)
                ' If the first surface is not a TinSurface, the assignment throws. The catch below
                ' then aborts the transaction.
                Dim oTinSurface As TinSurface = ssId.GetObject(OpenMode.ForWrite)

                ' The extents are read before simplification, so they describe the surface as it
                ' was.
                Dim surfaceProps As GeneralSurfaceProperties = oTinSurface.GetGeneralProperties

                ' Style changes apply only when TERRENO already exists. The simplification below
                ' runs either way.
                If oDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                    Dim oSurfStyle As SurfaceStyle = oDoc.Styles.SurfaceStyles("TERRENO").GetObject(OpenMode.ForWrite)
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = False 'Esconde as inclinações
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = True 'Mostra os triangulos
                    ' Plan triangles are shown and model triangles hidden. AgkTri toggles from
                    ' this state.
                    oSurfStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.Triangles).Visible = False 'Esconde os triangulos 3d
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Boundary).Visible = True 'Mostra as bordas
                    oSurfStyle.BoundaryStyle.DisplayExteriorBoundaries = True 'Mostra bordas externas
                    oSurfStyle.BoundaryStyle.DisplayInteriorBoundaries = False 'Não Mostra as bordas internas
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False 'Esconde as curvas mestras
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False 'Esconde as curvas intermediárias
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False 'Esconde as curvas do usuário
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False 'Esconde as direções
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = False 'Esconde as elevações
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = False 'Esconde as inclinações
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False 'Esconde as setas de inclinação
                    oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = True
                End If

                Dim p3Ds As New Point3dCollection
                p3Ds.Add(New Point3d(surfaceProps.MinimumCoordinateX, surfaceProps.MinimumCoordinateY, 0))
                p3Ds.Add(New Point3d(surfaceProps.MinimumCoordinateX, surfaceProps.MaximumCoordinateY, 0))
                p3Ds.Add(New Point3d(surfaceProps.MaximumCoordinateX, surfaceProps.MaximumCoordinateY, 0))
                p3Ds.Add(New Point3d(surfaceProps.MaximumCoordinateX, surfaceProps.MinimumCoordinateY, 0))

                ' Rebuild the surface by simplification, removing 25% of the points
                Dim So As SurfaceSimplifyOptions
                So = New SurfaceSimplifyOptions(Autodesk.Civil.SurfaceSimplifyType.EdgeContraction)
                So.MaximumChangeInElevation = 0.1
                So.PercentageToRemove = 0.25
                ' The elevation limit of 0.1 is set but not used. Only the percentage criterion
                ' applies, so a quarter of the points are removed whatever the elevation change.
                So.UseMaximumChangeInElevation = False
                So.UsePercentageToRemove = True
                oTinSurface.SimplifySurface(So)

                ' Display message for the end of the process 
                oEditor.WriteMessage(vbLf & I18n.TXT("@cmd_string30"))

            Else

                oEditor.WriteMessage(I18n.TXT("@cmd_string64"))

            End If
            ' Save the new object to the database 
            tr.Commit()
        Catch ex As System.Exception
            ' Display error message 
            oEditor.WriteMessage(ex.Message)
            tr.Abort()
        End Try
    End Sub

    <CommandMethod("AgkTri")> _
    Public Sub MostraTriangulos()

        Dim oDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim oEditor As Editor = acDoc.Editor

        ' Without the TERRENO style, only the message is written and no transaction is opened.
        If oDoc.Styles.SurfaceStyles.Contains("TERRENO") Then

            Using oTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
                Try
                    Dim ssCol As ObjectIdCollection = oDoc.GetSurfaceIds()
                    If (ssCol.Count > 0) Then
                        Dim oSurfStyleId As ObjectId = oDoc.Styles.SurfaceStyles("TERRENO")
                        Dim oSurfStyle As SurfaceStyle = oSurfStyleId.GetObject(OpenMode.ForWrite)
                        ' This toggles the triangles. If either the plan or the model triangles
                        ' are hidden, both are shown. Otherwise only the plan triangles are hidden
                        ' and the model triangles stay visible. Repeated runs alternate between
                        ' these two states.
                        If (oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False) Or (oSurfStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.Triangles).Visible = False) Then
                            oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = True 'Mostra os triangulos 3d
                            oSurfStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.Triangles).Visible = True
                        Else
                            oSurfStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = False 'Esconde os triangulos em planta
                            oSurfStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.Triangles).Visible = True
                        End If
                        Dim surface As TinSurface = ssCol(0).GetObject(OpenMode.ForWrite)
                        ' Only the first surface in the drawing is rebuilt after the style change.
                        surface.Rebuild()
                    Else
                        oEditor.WriteMessage(I18n.TXT("@cmd_string64"))
                    End If
                    oTrans.Commit()
                Catch ex As System.Exception
                    oEditor.WriteMessage(I18n.TXT("@cmd_string31") & " ", ex.Message)
                    oTrans.Abort()
                End Try
            End Using
        Else
            oEditor.WriteMessage(I18n.TXT("@cmd_string14"))
        End If
    End Sub

    <CommandMethodAttribute("AgkTxv")> _
    Public Sub TaxasVariaveis()
        ' The shared point list is cleared first so points from a previous dialog do not reach
        ' ModeloTX.
        TxVar.DORLATIA_TXVAR_POINTS.Clear()
        Dim tela As New TxVar()
        tela.ShowDialog()
        ' ModeloTX runs only when the dialog closes with OK.
        If tela.DialogResult = System.Windows.Forms.DialogResult.OK Then
            tela.ModeloTXVAR(TxVar.DORLATIA_TXVAR_POINTS)
        End If

    End Sub

    ' Função para selecionar linhas representativas do terreno
    Public Function AgkSupBase() As ObjectId

        ' Retrieve the current Civil 3D document 
        Dim oDoc As CivilDocument = CivilApplication.ActiveDocument

        ' Get the Civil 3D document editor 
        Dim oEditor As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Make a selection
        Dim strFilter(0) As TypedValue
        ' The filter limits the selection to AutoCAD point entities, which is what the loop below
        ' reads as DBPoint.
        strFilter.SetValue(New TypedValue(DxfCode.Start, "POINT"), 0)

        Dim filter As SelectionFilter = New SelectionFilter(strFilter)

        ' Get the Civil 3D document database 
        Dim oDb As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ' Select points only on plan view
        ed.WriteMessage(vbLf & I18n.TXT("@cmd_string32"))

        Dim acResult As PromptSelectionResult = ed.GetSelection(filter)
        Dim oPointCloud As DBPoint
        ' Check the result 
        If Not acResult Is Nothing Then

            ' Make sure you have a surface style to use 
            If Not oDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                ' The style is created and committed in its own transaction. This lets the lookup
                ' by name in the next transaction find it.
                Using oTran As Transaction = oDb.TransactionManager.StartTransaction()
                    Try
                        Dim osurfstyl As SurfaceStyle = oDoc.Styles.SurfaceStyles.Add("TERRENO").GetObject(OpenMode.ForWrite)
                        osurfstyl.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = True
                        osurfstyl.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = True
                        oTran.Commit()
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' Display error message 
                        ed.WriteMessage(ex.ToString())
                        oTran.Abort()
                    End Try
                End Using
            End If

            Using oTran As Transaction = oDb.TransactionManager.StartTransaction()
                Try

                    ' Check the selection result for selection error 
                    If acResult.Status <> PromptStatus.OK Then

                        ' Returning inside the Using disposes the uncommitted transaction, so
                        ' nothing is created when the selection is cancelled.
                        Return ObjectId.Null
                    End If

                    ' translation added
                    Dim surfacename As String
                    ' This name is also matched by AgkVolBag when it erases surfaces from an
                    ' earlier run.
                    surfacename = I18n.TXT("@cmd_string33")

                    ' Create the TinSurface with the TERRENO surface style
                    Dim oSurfStyleId As ObjectId = oDoc.Styles.SurfaceStyles("TERRENO")
                    Dim oTinSurfaceId As ObjectId = _
                    TinSurface.Create(surfacename, oSurfStyleId)
                    Dim oTinSurface As TinSurface = _
                    oTinSurfaceId.GetObject(OpenMode.ForWrite)

                    ' Retrieve the selected 3d point objects 
                    Dim Dt As New Point3dCollection
                    ' Loop through the results and get the point object Ids 
                    For Each id As ObjectId In acResult.Value.GetObjectIds()
                        oTran.GetObject(id, OpenMode.ForRead)
                        ' The third argument also opens erased objects.
                        oPointCloud = TryCast(oTran.GetObject(id, OpenMode.ForRead, True), DBPoint)
                        Dt.Add(New Point3d(oPointCloud.Position.X, oPointCloud.Position.Y, oPointCloud.Position.Z))
                    Next

                    ' the following adds vertices to the base surface
                    oTinSurface.AddVertices(Dt)

                    ' Save the new object to the database 
                    oTran.Commit()
                    Return oTinSurfaceId

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Display error message 
                    ed.WriteMessage(ex.ToString())
                    oTran.Abort()
                    Return ObjectId.Null
                End Try
            End Using
        End If

        ' This is reached only when GetSelection returned Nothing.
        Return ObjectId.Null
    End Function

    Public Function AgkSupComparison() As ObjectId

        ' Retrieve the current Civil 3D document 
        Dim oDoc As CivilDocument = CivilApplication.ActiveDocument

        ' Get the Civil 3D document editor 
        Dim oEditor As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Make a selection
        Dim strFilter(0) As TypedValue
        strFilter.SetValue(New TypedValue(DxfCode.Start, "POINT"), 0)

        Dim filter As SelectionFilter = New SelectionFilter(strFilter)

        ' Get the Civil 3D document database 
        Dim oDb As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ' Select points only on plan view
        ed.WriteMessage(vbLf & I18n.TXT("@cmd_string34"))

        Dim acResult As PromptSelectionResult = ed.GetSelection(filter)
        Dim oPointCloud As DBPoint
        ' Check the result 
        If Not acResult Is Nothing Then

            ' Make sure you have a surface style to use 
            If Not oDoc.Styles.SurfaceStyles.Contains("TERRENO") Then
                ' The style is created and committed in its own transaction so the later lookup by
                ' name finds it.
                Using oTran As Transaction = oDb.TransactionManager.StartTransaction()
                    Try
                        Dim osurfstyl As SurfaceStyle = oDoc.Styles.SurfaceStyles.Add("TERRENO").GetObject(OpenMode.ForWrite)
                        osurfstyl.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = True
                        osurfstyl.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = True
                        oTran.Commit()
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' Display error message 
                        ed.WriteMessage(ex.ToString())
                        oTran.Abort()
                    End Try
                End Using
            End If

            Using oTran As Transaction = oDb.TransactionManager.StartTransaction()
                Try

                    ' Check the selection result for selection error 
                    If acResult.Status <> PromptStatus.OK Then

                        ' Returning inside the Using disposes the uncommitted transaction, so
                        ' nothing is created when the selection is cancelled.
                        Return ObjectId.Null
                    End If

                    ' translation added
                    Dim surfacename As String
                    ' This name is also matched by AgkVolBag when it erases surfaces from an
                    ' earlier run.
                    surfacename = I18n.TXT("@cmd_string35")

                    ' Create the TinSurface with the TERRENO surface style
                    Dim oSurfStyleId As ObjectId = oDoc.Styles.SurfaceStyles("TERRENO")
                    Dim oTinSurfaceId As ObjectId = _
                    TinSurface.Create(surfacename, oSurfStyleId)
                    Dim oTinSurface As TinSurface = _
                    oTinSurfaceId.GetObject(OpenMode.ForWrite)

                    ' Retrieve the selected 3d point objects 
                    Dim Dt As New Point3dCollection
                    ' Loop through the results and get the point object Ids 
                    For Each id As ObjectId In acResult.Value.GetObjectIds()
                        oTran.GetObject(id, OpenMode.ForRead)
                        oPointCloud = TryCast(oTran.GetObject(id, OpenMode.ForRead, True), DBPoint)
                        Dt.Add(New Point3d(oPointCloud.Position.X, oPointCloud.Position.Y, oPointCloud.Position.Z))
                    Next

                    ' the following adds vertices to the comparison surface
                    oTinSurface.AddVertices(Dt)

                    ' Save the new object to the database 
                    oTran.Commit()
                    Return oTinSurfaceId

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Display error message 
                    ed.WriteMessage(ex.ToString())
                    oTran.Abort()
                    Return ObjectId.Null
                End Try
            End Using
        End If

        Return ObjectId.Null
    End Function

    <CommandMethodAttribute("AgkVolBag")> _
       Public Sub CreateTinVolumeSurface()

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim oEditor As Editor = acDoc.Editor
        Dim oDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim oDb As Database = acDoc.Database
        ' erasing surfaces left by a previous run
        Using oTx As Transaction = oDb.TransactionManager.StartTransaction
            Try

                ' GetSurfaceIds()(0) throws when the drawing has no surface. The catch below
                ' reports it, and the command still goes on to the point selection, because this
                ' cleanup has its own transaction.
                Dim oobjectId As ObjectId = oDoc.GetSurfaceIds()(0)
                Dim oBaseTin As TinSurface = oobjectId.GetObject(OpenMode.ForWrite)
                For Each Sufer In oDoc.GetSurfaceIds()
                    oBaseTin = Sufer.GetObject(OpenMode.ForWrite)
                    ' Surfaces from an earlier run are found only by their translated names. These
                    ' names must match the ones used by AgkSupBase, AgkSupComparison and the
                    ' volume surface. The match uses the current translation.
                    If oBaseTin.Name = I18n.TXT("@cmd_string33") Or oBaseTin.Name = I18n.TXT("@cmd_string35") Or oBaseTin.Name = I18n.TXT("@cmd_string37") Then

                        oBaseTin.Erase()

                    End If
                Next


                oTx.Commit()
            Catch ex As System.Exception

                oEditor.WriteMessage(I18n.TXT("@cmd_string36") & " {0}", ex.Message)
                oTx.Abort()
            End Try
        End Using

        Dim oBasetinsup = AgkSupBase()
        ' The comparison selection is asked for only when a base surface was created. Cancelling
        ' the base selection ends the command without a volume surface.
        If oBasetinsup <> ObjectId.Null Then

            Dim oSurfaceComp As ObjectId = AgkSupComparison()
            ' This name is matched by the cleanup at the start of this command on the next run.
            Dim SurfaceName = I18n.TXT("@cmd_string37")

            ' Create the volume surface using the base and comparison surfaces
            Using oTx As Transaction = oDb.TransactionManager.StartTransaction
                Try

                    Dim oVolumeSurfaceId As ObjectId = TinVolumeSurface.Create(SurfaceName, oBasetinsup, oSurfaceComp)
                    ' The message rounds each volume to two decimals. The total adds the unrounded
                    ' fill and cut, for example 120.456 + 80.334 = 200.79.
                    Dim oVolumeSurface As TinVolumeSurface = oVolumeSurfaceId.GetObject(OpenMode.ForWrite)

                    ' get the volume information with no boundary applied and no composite volume boundary
                    MsgBox(I18n.TXT("@cmd_string38") & " " & Math.Round(oVolumeSurface.GetVolumeProperties().AdjustedFillVolume, 2) & " m³" & vbNewLine &
                           I18n.TXT("@cmd_string39") & " " & Math.Round(oVolumeSurface.GetVolumeProperties().AdjustedCutVolume, 2) & " m³" & vbNewLine & vbNewLine & I18n.TXT("@cmd_string40") & " " & Math.Round(oVolumeSurface.GetVolumeProperties().AdjustedFillVolume + oVolumeSurface.GetVolumeProperties().AdjustedCutVolume, 2) & " m³", MsgBoxStyle.Information, I18n.TXT("@cmd_string41") & " ")

                    oTx.Commit()
                Catch ex As System.Exception
                    oEditor.WriteMessage(I18n.TXT("@cmd_string42") & " {0}", ex.Message)
                    oTx.Abort()
                End Try
            End Using

        End If


    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Função que Extrai a grid de pontos do terreno modelado.
    <CommandMethod("CDS_ExtractGrid")> _
    Public Sub CDS_ExtractGrid()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim oEditor As Editor = doc.Editor
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Try
                'prompts the user to select the Tin Surface
                Dim tinsurfID As ObjectId
                tinsurfID = promptForTinSurface()
                If tinsurfID = ObjectId.Null Then
                    oEditor.WriteMessage(vbLf & "No TIN Surface selected.")
                    ' Exit Sub inside the Using disposes the transaction without committing it.
                    Exit Sub
                End If

                Dim oCivil As CivilDocument = CivilApplication.ActiveDocument

                ' The grid settings are applied only when TERRENO is created here. An existing
                ' TERRENO keeps its own grid intervals and display mode.
                If Not oCivil.Styles.SurfaceStyles.Contains("TERRENO") Then
                    Dim oidSTyle As ObjectId
                    oidSTyle = oCivil.Styles.SurfaceStyles.Add("TERRENO")
                    Dim osStyleTerreno As SurfaceStyle = oidSTyle.GetObject(OpenMode.ForWrite)
                    osStyleTerreno.GridStyle.PrimaryGridInterval = 100
                    osStyleTerreno.GridStyle.SecondaryGridInterval = 100
                    ' The grid is drawn flattened to elevation 0 rather than following the surface
                    ' elevations.
                    osStyleTerreno.GridStyle.DisplayMode = SurfaceDisplay3dType.FlattenToElevation
                    osStyleTerreno.GridStyle.FlattenToElevationBy = 0
                End If

                'Retrieve the selected TIN surface from the object id
                Dim tinsurf As TinSurface = TryCast(tinsurfID.GetObject(OpenMode.ForWrite), TinSurface)
                ' Set the surface style 
                Dim oidSurfStyleID As ObjectId = oCivil.Styles.SurfaceStyles("TERRENO")
                ' The style is assigned before extraction because ExtractGridded takes its grid
                ' from the surface style.
                tinsurf.StyleId = oidSurfStyleID
                Dim ids As ObjectIdCollection = tinsurf.ExtractGridded(Autodesk.Civil.SurfaceExtractionSettingsType.Model)
                For Each id As ObjectId In ids
                    ' Check for NULL object 
                    Dim gridTIN3Dpoly As Polyline3d = TryCast(id.GetObject(OpenMode.ForWrite), Polyline3d)
                    If Not gridTIN3Dpoly Is Nothing Then
                        Using gridTIN3Dpoly
                            ' Each grid polyline is coloured red by RGB value rather than by
                            ' colour index.
                            gridTIN3Dpoly.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 0, 0)
                        End Using
                    End If

                Next

                tr.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' Display error message 
                oEditor.WriteMessage("Failed to create volume surface: {0}", ex.Message)
                tr.Abort()
            End Try
        End Using
    End Sub
#End Region

End Class
