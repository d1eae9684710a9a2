' Previews rainfall runoff on the TIN surface held in Comandos.oSurface_Shared by placing
' waterdrop paths on a regular grid. SCHUVA_Load derives a range of grid spacings and a
' flood-marker radius from the surface's 2D area, and reads four preset intensities from the
' per-user registry. An intensity from 0 to 100 maps linearly to a spacing, so a higher intensity
' gives a denser grid. Almost every control change first erases the entities tracked in
' drops_shared and ExtremidadesWaterdrops, then calls Simula_Chuva_Amostra, which samples the
' grid, keeps the end points of long drops as sinks and passes them to markSinks. Those id
' collections are the shared state that lets each rerun, and Cancel, remove what the previous run
' drew.
Option Explicit On
Imports Civil = Autodesk.Civil.ApplicationServices
Imports Cad = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Db = Autodesk.AutoCAD.DatabaseServices
Imports Gem = Autodesk.AutoCAD.Geometry
Imports Edi = Autodesk.AutoCAD.EditorInput
Imports Aut = Autodesk.AutoCAD
Imports Ap = Autodesk.AutoCAD.ApplicationServices
Imports AGK_Translation_Loader


Public Class SCHUVA

    ''' <summary>
    ''' Initialising this field calls I18n.Load when the form object is built, so the loader has run
    ''' before SCHUVA_Load does its I18n.TXT lookups.
    ''' </summary>
    Public LNG As Boolean = I18n.Load

    ''' <summary>
    ''' Width and height of the surface's bounding box, set in SCHUVA_Load and passed unchanged to
    ''' every Simula_Chuva_Amostra rerun.
    ''' </summary>
    Public DX, DY As Double
    ''' <summary>
    ''' MENORGRID and MAIORGRID bound the grid spacing, Passo is one hundredth of their difference,
    ''' and ESP is the spacing in use, derived from the intensity slider.
    ''' </summary>
    Public MENORGRID, MAIORGRID, ESP, Passo As Double
    ''' <summary>
    ''' Corners of the surface bounds; MIN is the origin of the sampling grid.
    ''' </summary>
    Public MIN, MAX As Gem.Point3d

    ''' <summary>
    ''' Ids of the DBPoint outlet markers created by markSinks; they are erased before each rerun
    ''' and on Cancel.
    ''' </summary>
    Public ExtremidadesWaterdrops As New Db.ObjectIdCollection
    ''' <summary>
    ''' PPOCAS and QPOCAS are index-aligned. PPOCAS holds each distinct sink that got an outlet
    ''' marker, and QPOCAS at the same index counts how many waterdrops ended there.
    ''' </summary>
    Public PPOCAS As New Gem.Point3dCollection
    Public QPOCAS As New List(Of Double)

    ''' <summary>
    ''' Shared across instances, so it outlives any one dialog. It holds the ids of the waterdrop
    ''' polylines and flood markers the preview drew, which the handlers erase before redrawing;
    ''' SCHUVA_Load starts it empty.
    ''' </summary>
    Public Shared drops_shared As New Db.ObjectIdCollection

    ''' <summary>
    ''' Ten times the flood-marker radius. Each Alagamento call in the preview passes RaioMax / 10,
    ''' and RaioAlaga_ValueChanged keeps RaioMax equal to RaioAlaga.Value * 10.
    ''' </summary>
    Private RaioMax As Double = 0

    ''' <summary>
    ''' Four preset intensities in the order of cbIntensidade items 1 to 4, so item i reads index i
    ''' - 1.
    ''' </summary>
    Private lintensidades As New List(Of Short)

    ''' <summary>
    ''' Instance whose taDentro test gates the flood markers in markSinks and the ray walk in
    ''' map_lagoa.
    ''' </summary>
    Private RECURSOS As New Comandos

    ''' <summary>
    ''' Escape with no modifier key closes the dialog as Cancel, since ControlBox is off. This path
    ''' runs the same style reset and erasure as Button2_Click.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If Control.ModifierKeys = Keys.None AndAlso keyData = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Button2_Click(btnCancel, EventArgs.Empty)
        End If
        ' The key still goes to the base handler after the cleanup, so normal dialog key
        ' processing is kept.
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Sets the translated captions and loads the intensity presets. It then derives the spacing
    ''' range and flood radius from Comandos.oSurface_Shared, which must already be assigned before
    ''' the form loads because its Bounds and terrain properties are read here.
    ''' </summary>
    Private Sub SCHUVA_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = I18n.TXT("@SCHU_SCHUVA")
        chkSaida.Text = I18n.TXT("@SCHU_chkSaida")
        chkTema.Text = I18n.TXT("@SCHU_chkTema")
        chkAlaga.Text = I18n.TXT("@SCHU_chkAlaga")
        chkSimp.Text = I18n.TXT("@SCHU_chkSimp")
        chkElevacoes.Text = I18n.TXT("@SCHU_chkElevacoes")
        chkSetaEscoa.Text = I18n.TXT("@SCHU_chkSetaEscoa")
        GroupBox3.Text = I18n.TXT("@SCHU_GroupBox3")
        GroupBox2.Text = I18n.TXT("@SCHU_GroupBox2")
        GroupBox1.Text = I18n.TXT("@SCHU_GroupBox1")
        grpbxEnxurrada.Text = I18n.TXT("@SCHU_grpbxEnxurrada")
        btnEnxurrada.Text = I18n.TXT("@SCHU_btnEnxurrada")
        btnLimpar.Text = I18n.TXT("@SCHU_btnLimpar")
        grpbxAlagamento.Text = I18n.TXT("@SCHU_grpbxAlagamento")
        chkAlaga.Text = I18n.TXT("@SCHU_chkAlaga")
        lblRaioAlaga.Text = I18n.TXT("@SCHU_lblRaioAlaga")
        chkLegFlood.Text = I18n.TXT("@SCHU_chkLegFlood")
        btnEspTela.Text = I18n.TXT("@SCHU_btnEspTela")

        btnSave.Enabled = False

        ' Item 0 "---" is a no-selection placeholder. Items 1 to 4 line up with lintensidades
        ' indexes 0 to 3, so the Add order here and the registry reads below must stay in step.
        cbIntensidade.Items.Clear()
        cbIntensidade.Items.Add("---")
        cbIntensidade.Items.Add(I18n.TXT("@SCHU_fraca"))
        cbIntensidade.Items.Add(I18n.TXT("@SCHU_moderada"))
        cbIntensidade.Items.Add(I18n.TXT("@SCHU_forte"))
        cbIntensidade.Items.Add(I18n.TXT("@SCHU_violenta"))

        btnSave.Enabled = False

        'Requisitos
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Fraca", Nothing) = Nothing Then

            ' A missing preset is written with its default (15, 35, 65 and 90 for the four presets
            ' in order), and the same default is cached. The comparison with Nothing is
            ' late-bound, so a stored 0 also counts as missing and gets replaced. The subkey made
            ' by CreateSubKey is separate from the value; SetValue writes the value on the parent
            ' key.
            My.Computer.Registry.CurrentUser.CreateSubKey("Teltano\AgroCAD\Fraca").Close()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Fraca", 15)
            lintensidades.Add(15)
        Else
            ' GetValue returns an Object, which is narrowed to Short as it is added to the list.
            lintensidades.Add(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Fraca", Nothing))
        End If
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Moderada", Nothing) = Nothing Then
            My.Computer.Registry.CurrentUser.CreateSubKey("Teltano\AgroCAD\Moderada").Close()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Moderada", 35)
            lintensidades.Add(35)
        Else
            lintensidades.Add(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Moderada", Nothing))
        End If
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Forte", Nothing) = Nothing Then
            My.Computer.Registry.CurrentUser.CreateSubKey("Teltano\AgroCAD\Forte").Close()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Forte", 65)
            lintensidades.Add(65)
        Else
            lintensidades.Add(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Forte", Nothing))
        End If
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Violenta", Nothing) = Nothing Then
            My.Computer.Registry.CurrentUser.CreateSubKey("Teltano\AgroCAD\Violenta").Close()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Violenta", 90)
            lintensidades.Add(90)
        Else
            lintensidades.Add(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Violenta", Nothing))
        End If


        ' Fresh collections drop any ids from an earlier dialog, so this dialog's erase loops only
        ' reach entities it drew itself.
        drops_shared = New Db.ObjectIdCollection
        ExtremidadesWaterdrops = New Db.ObjectIdCollection
        PPOCAS = New Gem.Point3dCollection

        Dim terrainSurfaceArea As Double
        ' The extents give MIN and MAX for the grid, and the 2D terrain area drives both spacing
        ' limits and the flood radius.
        Dim min_max As Autodesk.AutoCAD.DatabaseServices.Extents3d = Comandos.oSurface_Shared.Bounds
        terrainSurfaceArea = Comandos.oSurface_Shared.GetTerrainProperties.SurfaceArea2D
        MAX = min_max.MaxPoint
        MIN = min_max.MinPoint

        DX = Math.Abs((MAX.X - MIN.X))
        DY = Math.Abs((MAX.Y - MIN.Y))

        ' Each limit is the side of a square cell when the area is split into 2500 or 100 cells.
        ' For an area of 1,000,000 this gives MENORGRID = sqrt(400) = 20, MAIORGRID = sqrt(10000)
        ' = 100 and Passo = 80 / 100 = 0.8.
        MENORGRID = Math.Sqrt(terrainSurfaceArea / 2500)
        MAIORGRID = Math.Sqrt(terrainSurfaceArea / 100)
        Passo = (MAIORGRID - MENORGRID) / (100)

        ' nGrid shows truncated spacings only. The simulation reads ESP, which keeps the fraction.
        nGrid.Minimum = Convert.ToInt32(Math.Truncate(MENORGRID))
        nGrid.Maximum = Convert.ToInt32(Math.Truncate(MAIORGRID))

        bIntensidade.Value = 15
        ' Intensity maps linearly to spacing: 100 gives MENORGRID and 0 gives MAIORGRID. With the
        ' numbers above and the starting value 15, ESP = 20 + 85 * 0.8 = 88.
        ESP = MENORGRID + (100 - bIntensidade.Value) * Passo
        nGrid.Value = Convert.ToInt32(Math.Truncate(ESP))

        ' RaioMax is area / 10000, so an area of 1,000,000 gives 100 and a marker radius of 10.
        ' The next two checks clamp RaioMax / 10 into RaioAlaga's Minimum to Maximum range before
        ' the value is shown.
        RaioMax = Comandos.oSurface_Shared.GetTerrainProperties.SurfaceArea2D / 10000


        If (RaioMax / 10) > RaioAlaga.Maximum Then
            RaioMax = RaioAlaga.Maximum * 10
        End If


        If (RaioMax / 10) < RaioAlaga.Minimum Then
            RaioMax = RaioAlaga.Minimum * 10
        End If

        RaioAlaga.Value = RaioMax / 10

        ' Keeps Save disabled until a preset is selected and the slider is moved.
        atu_cbintensidade()

    End Sub

    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Replaces the elevation analysis of the shared surface with nFX regions built by
    ''' Comandos.CalculateElevationRegions, then turns on the Elevations plan display in the
    ''' surface's style. A count above 50 is refused with a message and nothing changes. Any
    ''' exception is written to the command line and the transaction is aborted.
    ''' </summary>
    Public Sub MapeiaElevacoes(nFX As Integer)
        Dim cdoc As Civil.CivilDocument = Civil.CivilApplication.ActiveDocument
        Dim doc As Ap.Document = Cad.DocumentManager.MdiActiveDocument
        Dim ed As Edi.Editor = doc.Editor

        'Define a transaction to start
        Using ts As Db.Transaction =
            doc.Database.TransactionManager.StartTransaction
            Try

                If nFX <= 50 Then
                    Dim oObjectId As Db.ObjectId
                    ' The surface is reopened for write through its id inside this transaction,
                    ' because SetElevationData modifies it.
                    oObjectId = Comandos.oSurface_Shared.ObjectId
                    Dim oSurface As Autodesk.Civil.DatabaseServices.TinSurface =
                        oObjectId.GetObject(Aut.DatabaseServices.OpenMode.ForWrite)

                    Dim egd As Autodesk.Civil.DatabaseServices.SurfaceAnalysisElevationData()
                    egd = oSurface.Analysis.GetElevationData()

                    Dim abc As Autodesk.Civil.DatabaseServices.SurfaceAnalysisElevationData()

                    ' The regions are computed from oSurface_Shared and written to that same
                    ' surface.
                    abc = Comandos.CalculateElevationRegions(Comandos.oSurface_Shared, nFX, 150)

                    oSurface.Analysis.SetElevationData(abc)

                    Dim oSurfaceStyle As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle =
                    cdoc.Styles.SurfaceStyles.Item(oSurface.StyleName).GetObject(Aut.DatabaseServices.OpenMode.ForWrite)
                    ' The style is a shared style object, so the Elevations display turned on here
                    ' affects every surface that uses the same style.
                    oSurfaceStyle.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.Elevations).Visible = True

                    ts.Commit()
                    oSurface.Rebuild()
                Else
                    MsgBox(I18n.TXT("@cmd_string18"))
                End If



            Catch ex As Exception
                'Report what went wrong
                ed.WriteMessage(I18n.TXT("@cmd_string19") _
                                & "J1 {0}", ex.Message)
                ts.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Draws one rainfall preview in a single transaction, so any exception aborts the whole run
    ''' and only a message is written. It can show elevation bands and mark each boundary's highest
    ''' and lowest point, sets slope-arrow visibility, and erases the old outlet points. It then
    ''' puts a waterdrop at each grid node spaced ESP apart from MIN and passes each node's drops
    ''' through filterSinks and markSinks. With chkSimp checked, the drops run on a simplified
    ''' temporary copy instead of oSurface.
    ''' </summary>
    Public Sub Simula_Chuva_Amostra(ESP As Double, oSurface As Autodesk.Civil.DatabaseServices.TinSurface, MIN As Gem.Point3d, DX As Double, DY As Double)
        Dim doc As Ap.Document = Cad.DocumentManager.MdiActiveDocument
        Dim ed As Edi.Editor = doc.Editor
        Dim cdoc As Civil.CivilDocument = Civil.CivilApplication.ActiveDocument
        Dim acDb As Db.Database = doc.Database


        'Bloquear o documento
        Using docLock As Ap.DocumentLock = doc.LockDocument()
        Dim rec As New Comandos()


        'Defina uma transação para iniciar
        If (DX > 0 And DY > 0 And ESP > 0) Then
            Using ts As Db.Transaction = Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                Try
                    Cursor.Current = Cursors.WaitCursor

                    Dim Ncolunas_teste As Integer
                    Dim Nlinhas_teste As Integer
                    ' The counts include +1 and the loops run 0 To count inclusive, so each axis
                    ' gets count + 1 positions. With DX = 1000 and ESP = 88, the count is
                    ' Truncate(11.36) + 1 = 12, and the columns run 0 to 12. The last column sits
                    ' at MIN.X + 1056, beyond the extents, and such nodes only get a drop when
                    ' taDentro accepts them.
                    Ncolunas_teste = System.Convert.ToInt32(Math.Truncate(DX / ESP)) + 1
                    Nlinhas_teste = System.Convert.ToInt32(Math.Truncate(DY / ESP)) + 1

                    ' The previous run's ids are discarded here without erasing. The callers erase
                    ' those entities before calling this method.
                    drops_shared = New Db.ObjectIdCollection

                    Dim btTest As Db.BlockTable = ts.GetObject(acDb.BlockTableId, Db.OpenMode.ForRead)

                    Dim X, Y As Double
                    Dim Pt2d As Gem.Point2d

                    If chkElevacoes.Checked Then
                        ' The preview bands use five elevation regions.
                        MapeiaElevacoes(5)

                        'Tratamento da borda para alagamento de pontos altos e baixos
                        Dim vMaior As New Gem.Point3d(0, 0, 0)
                        Dim vMenor As New Gem.Point3d(0, 0, 0)
                        Dim vIds As Db.ObjectIdCollection

                        ' A surface with no boundary definitions falls back to its extracted plan
                        ' border. Each border polyline gets its own highest and lowest vertex, and
                        ' because the tests use >= and <=, the last of several tied vertices wins.
                        If Comandos.oSurface_Shared.BoundariesDefinition.Count = 0 Then
                            vIds = Comandos.oSurface_Shared.ExtractBorder(Autodesk.Civil.SurfaceExtractionSettingsType.Plan)
                            For Each objBorda As Object In vIds
                                Dim objEt As Db.Polyline3d = TryCast(objBorda.getobject(Db.OpenMode.ForWrite), Db.Polyline3d)
                                vMaior = New Gem.Point3d(0, 0, 0)
                                vMenor = New Gem.Point3d(0, 0, 0)
                                For Each v As Db.ObjectId In objEt
                                    Dim Vertex1 As Db.PolylineVertex3d = ts.GetObject(v, Db.OpenMode.ForRead)
                                    ' VB's Or evaluates both sides. The sentinel test is what lets
                                    ' the first vertex replace the origin, even when its Z is
                                    ' below 0.
                                    If vMaior = New Gem.Point3d(0, 0, 0) Or Vertex1.Position.Z >= vMaior.Z Then
                                        vMaior = Vertex1.Position
                                    End If
                                    If vMenor = New Gem.Point3d(0, 0, 0) Or Vertex1.Position.Z <= vMenor.Z Then
                                        vMenor = Vertex1.Position
                                    End If
                                Next

                                ' Green marks the highest vertex and yellow the lowest, both with
                                ' radius RaioMax / 10. The "drops" type puts their ids into
                                ' drops_shared, so the next rerun erases them along with the
                                ' waterdrops.
                                Alagamento(vMaior, RaioMax / 10, Aut.Colors.Color.FromRgb(0, 255, 0), "drops")
                                Alagamento(vMenor, RaioMax / 10, Aut.Colors.Color.FromRgb(255, 255, 0), "drops")
                            Next
                        End If

                        ' Only the vertices of each boundary definition's first item are read.
                        ' Their elevation is taken from the surface at the vertex XY, not from the
                        ' vertex's own Z.
                        For k As Integer = 0 To Comandos.oSurface_Shared.BoundariesDefinition.Count - 1
                            Dim myBoundary = Comandos.oSurface_Shared.BoundariesDefinition(k).Name.ToString
                            Dim cPts = Comandos.oSurface_Shared.BoundariesDefinition.Item(k).Item(0).Vertices
                            vMaior = New Gem.Point3d(0, 0, 0)
                            vMenor = New Gem.Point3d(0, 0, 0)
                            Dim pto3D As New Gem.Point3d(0, 0, 0)
                            For i As Integer = 0 To cPts.Count - 1
                                pto3D = cPts.Item(i)
                                Dim alt_pto As Double = Comandos.oSurface_Shared.FindElevationAtXY(pto3D.X, pto3D.Y)

                                If vMaior = New Gem.Point3d(0, 0, 0) Or alt_pto >= vMaior.Z Then
                                    vMaior = New Gem.Point3d(pto3D.X, pto3D.Y, alt_pto)
                                End If
                                If vMenor = New Gem.Point3d(0, 0, 0) Or alt_pto <= vMenor.Z Then
                                    vMenor = New Gem.Point3d(pto3D.X, pto3D.Y, alt_pto)
                                End If
                            Next

                            'Alagamento pontos altos e baixos
                            Alagamento(vMaior, RaioMax / 10, Aut.Colors.Color.FromRgb(0, 255, 0), "drops")
                            Alagamento(vMenor, RaioMax / 10, Aut.Colors.Color.FromRgb(255, 255, 0), "drops")
                        Next


                    Else

                        ' With the box unchecked, the Elevations display is hidden in the surface
                        ' style, which undoes what MapeiaElevacoes set on an earlier run.
                        Dim oSurfaceStyle As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle =
                            cdoc.Styles.SurfaceStyles.Item(oSurface.StyleName).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        oSurfaceStyle.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.Elevations).Visible = False
                    End If

                    ' Slope-arrow visibility is written on every run, so the style follows the
                    ' checkbox in both directions.
                    If chkSetaEscoa.Checked Then
                        'Habilitar setas de escoamento
                        Dim oSurfaceStyle As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle =
                            cdoc.Styles.SurfaceStyles.Item(oSurface.StyleName).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        oSurfaceStyle.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.SlopeArrows).Visible = True
                    Else
                        'Desabilitar setas de escoamento
                        Dim oSurfaceStyle As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle =
                            cdoc.Styles.SurfaceStyles.Item(oSurface.StyleName).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        oSurfaceStyle.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.SlopeArrows).Visible = False
                    End If

                    Dim btrTest_2 As Db.BlockTableRecord = ts.GetObject(btTest(Db.BlockTableRecord.ModelSpace), Db.OpenMode.ForWrite)

                    Dim incremento As Double = Math.Truncate(oSurface.Triangles.Count / 5000)

                    X = MIN.X
                    Y = MIN.Y
                    Pt2d = New Gem.Point2d(X, Y)

                    ' The previous outlet points are erased inside this transaction, and PPOCAS
                    ' restarts so no old sink counts as a duplicate.
                    If ExtremidadesWaterdrops.Count > 0 Then
                        For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                            Dim DBPoint_pto As Db.DBPoint
                            DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                            DBPoint_pto.Erase()
                        Next
                        ExtremidadesWaterdrops = New Db.ObjectIdCollection
                        PPOCAS = New Gem.Point3dCollection
                    End If

                    ' The simplified copy is a new TIN surface named "TEMP" with oSurface's style.
                    ' oSurface is pasted into it, and it is simplified by edge contraction. It is
                    ' erased after sampling, so only the drops and markers stay in the drawing.
                    If chkSimp.Checked Then
                        Dim nSurfaceId As Db.ObjectId
                        nSurfaceId = Autodesk.Civil.DatabaseServices.TinSurface.Create("TEMP", oSurface.StyleId)
                        Dim nSurface As Autodesk.Civil.DatabaseServices.TinSurface =
                            nSurfaceId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        nSurface.PasteSurface(oSurface.ObjectId)
                        Dim prop As Autodesk.Civil.DatabaseServices.GeneralSurfaceProperties
                        prop = nSurface.GetGeneralProperties
                        Dim ptcltn As New Gem.Point3dCollection
                        ptcltn.Add(New Gem.Point3d(prop.MinimumCoordinateX, prop.MinimumCoordinateY, 0)) ' min
                        ptcltn.Add(New Gem.Point3d(prop.MinimumCoordinateX, prop.MaximumCoordinateY, 0))
                        ptcltn.Add(New Gem.Point3d(prop.MaximumCoordinateX, prop.MaximumCoordinateY, 0)) ' max
                        ptcltn.Add(New Gem.Point3d(prop.MaximumCoordinateX, prop.MinimumCoordinateY, 0))

                        Dim ssOptionsTypeCustom As New Autodesk.Civil.DatabaseServices.SurfaceSimplifyOptions(Autodesk.Civil.SurfaceSimplifyType.EdgeContraction)
                        ' dvSimp caps the elevation change, and pctSimp is a whole percent turned
                        ' into a fraction, so 30 becomes 0.3. Both limits are switched on.
                        ssOptionsTypeCustom.MaximumChangeInElevation = dvSimp.Value
                        ssOptionsTypeCustom.PercentageToRemove = CDbl(pctSimp.Value) / 100
                        ssOptionsTypeCustom.UseMaximumChangeInElevation = True
                        ssOptionsTypeCustom.UsePercentageToRemove = True

                        nSurface.SimplifySurface(ssOptionsTypeCustom)

                        ' Same sampling as the other branch, but the drops run over the simplified
                        ' surface.
                        For col As Integer = 0 To Ncolunas_teste Step 1
                            For lin As Integer = 0 To Nlinhas_teste Step 1
                                Pt2d = New Gem.Point2d(X + ESP * col, Y + ESP * lin)

                                If rec.taDentro(nSurface, Pt2d) Then
                                    ' Every polyline id the drop returns goes into drops_shared so
                                    ' a later rerun or Cancel can erase it. filterSinks then
                                    ' styles those polylines and returns the ends of the long
                                    ' ones, and markSinks marks them.
                                    Dim objectIds As Db.ObjectIdCollection = nSurface.Analysis.CreateWaterdrop(Pt2d, Autodesk.Civil.WaterdropObjectType.Polyline2D)
                                    For Each dentro As Db.ObjectId In objectIds
                                        drops_shared.Add(dentro)
                                    Next
                                    markSinks(ts, filterSinks(objectIds, calculateLongestWaterDrop(objectIds), chkTema.Checked))
                                End If
                            Next
                        Next
                        nSurface.Erase()
                    Else
                        For col As Integer = 0 To Ncolunas_teste Step 1
                            For lin As Integer = 0 To Nlinhas_teste Step 1
                                Pt2d = New Gem.Point2d(X + ESP * col, Y + ESP * lin)

                                ' Each node must pass taDentro before CreateWaterdrop is asked for
                                ' a drop from it.
                                If rec.taDentro(oSurface, Pt2d) Then
                                    Dim objectIds As Db.ObjectIdCollection = oSurface.Analysis.CreateWaterdrop(Pt2d, Autodesk.Civil.WaterdropObjectType.Polyline2D)
                                    For Each dentro As Db.ObjectId In objectIds
                                        drops_shared.Add(dentro)
                                    Next
                                    markSinks(ts, filterSinks(objectIds, calculateLongestWaterDrop(objectIds), chkTema.Checked))
                                End If
                            Next
                        Next
                    End If

                    Cursor.Current = Cursors.Default
                    ts.Commit()
                Catch ex As Exception
                    'Report what went wrong
                    ed.WriteMessage(I18n.TXT("@cmd_string29") _
                                    & "J2 {0}", ex.Message)
                    ts.Abort()
                End Try
            End Using
        End If

        ' The screen is refreshed even when the guard skipped the simulation, so the caller's
        ' erasures become visible.
        ed.UpdateScreen()
        End Using

    End Sub

    ''' <summary>
    ''' Clones the given surface and simplifies the clone by edge contraction, with only the
    ''' percentage limit switched on, so the 0.1 elevation value has no effect. menosPercent is used
    ''' as given, as a fraction in the same way as pctSimp / 100, so 0.3 removes 30 percent. Only
    ''' AutoCAD runtime exceptions are caught, and they abort the transaction. The clone is not
    ''' appended to the drawing here, and nothing is returned.
    ''' </summary>
    Public Sub Simplifica_Superficie(oSurface As Autodesk.Civil.DatabaseServices.TinSurface, menosPercent As Double)
        Using ts As Autodesk.AutoCAD.DatabaseServices.Transaction =
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim nSurface As Autodesk.Civil.DatabaseServices.TinSurface = oSurface.Clone
                Dim prop As Autodesk.Civil.DatabaseServices.GeneralSurfaceProperties
                prop = nSurface.GetGeneralProperties
                Dim ptcltn As New Gem.Point3dCollection
                ptcltn.Add(New Gem.Point3d(prop.MinimumCoordinateX, prop.MinimumCoordinateY, 0)) ' min
                ptcltn.Add(New Gem.Point3d(prop.MinimumCoordinateX, prop.MaximumCoordinateY, 0))
                ptcltn.Add(New Gem.Point3d(prop.MaximumCoordinateX, prop.MaximumCoordinateY, 0)) ' max
                ptcltn.Add(New Gem.Point3d(prop.MaximumCoordinateX, prop.MinimumCoordinateY, 0))

                Dim ssOptionsTypeCustom As New Autodesk.Civil.DatabaseServices.SurfaceSimplifyOptions(Autodesk.Civil.SurfaceSimplifyType.EdgeContraction)
                ssOptionsTypeCustom.MaximumChangeInElevation = 0.1
                ssOptionsTypeCustom.PercentageToRemove = menosPercent
                ssOptionsTypeCustom.UseMaximumChangeInElevation = False
                ssOptionsTypeCustom.UsePercentageToRemove = True
                nSurface.SimplifySurface(ssOptionsTypeCustom)
                ts.Commit()
            Catch ep As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Styles each drop polyline and returns the end points of drops longer than a quarter of
    ''' longest. With Tema set, drops are 5 units wide at alpha 51 of 255, which is mostly
    ''' transparent. Otherwise they are zero width at alpha 255, which is opaque; both are white.
    ''' With longest = 400 the cut-off is 100, so a 120 drop's end point is kept and an 80 drop's is
    ''' not. An empty collection returns an empty result, and repeated end points are returned once
    ''' per drop.
    ''' </summary>
    Public Shared Function filterSinks(drops As Db.ObjectIdCollection, longest As Double, ByVal Tema As Boolean) As Gem.Point3dCollection
        Dim sinks As New Gem.Point3dCollection
        For Each objId As Db.ObjectId In drops
            ' ObjectId.GetObject goes through the top transaction, so the caller's transaction
            ' must be open. The drops are opened for write because the styling changes them.
            Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
            If Tema = True Then
                Dim VarAlpha As Byte = 51
                Dim Lwt As New Aut.Colors.Transparency(VarAlpha)
                drop.ConstantWidth = 5
                drop.Transparency = Lwt
                drop.Color = Aut.Colors.Color.FromRgb(255, 255, 255)
            Else
                Dim VarAlpha As Byte = 255
                Dim Lwt As New Aut.Colors.Transparency(VarAlpha)
                drop.ConstantWidth = 0
                drop.Transparency = Lwt
                drop.Color = Aut.Colors.Color.FromRgb(255, 255, 255)
            End If

            ' The comparison is strict, so a drop of exactly a quarter of longest is dropped. The
            ' longest drop itself is always kept when its length is above 0.
            If drop.Length > (longest * 0.25) Then
                sinks.Add(drop.EndPoint)
            End If
        Next
        Return sinks
    End Function

    ''' <summary>
    ''' For each sink not yet in PPOCAS, this may draw a red flood marker and a cyan outlet DBPoint;
    ''' a sink already in PPOCAS only raises its count in QPOCAS. It writes to model space through
    ''' the caller's open transaction.
    ''' </summary>
    Public Sub markSinks(ts As Db.Transaction, sinks As Gem.Point3dCollection)
        Dim doc As Ap.Document = Cad.DocumentManager.MdiActiveDocument
        Dim bt As Db.BlockTable = TryCast(ts.GetObject(doc.Database.BlockTableId,
        Db.OpenMode.ForRead), Db.BlockTable)
        Dim btr As Db.BlockTableRecord = TryCast(ts.GetObject(bt(Db.BlockTableRecord.ModelSpace), Db.OpenMode.ForWrite), Db.BlockTableRecord)
        Dim sizePoint As Integer = 10
        ' Pdmode and Pdsize are drawing-wide settings. Setting them here changes how every DBPoint
        ' in the drawing is displayed, not only these markers.
        doc.Database.Pdmode = 35
        doc.Database.Pdsize = sizePoint

        For Each sink As Gem.Point3d In sinks
            'End of Waterdrop
            'Marca o final do waterdrop (ponto baixo)
            If PPOCAS.Contains(sink) = False Then
                If chkAlaga.Checked Then
                    '    Alagamento tipo cruz
                    If RECURSOS.taDentro(Comandos.oSurface_Shared, DRENAGEM.PolarPoints(New Gem.Point2d(sink.X, sink.Y), 0, 10)) Then
                        If RECURSOS.taDentro(Comandos.oSurface_Shared, DRENAGEM.PolarPoints(New Gem.Point2d(sink.X, sink.Y), Math.PI / 2, 10)) Then
                            If RECURSOS.taDentro(Comandos.oSurface_Shared, DRENAGEM.PolarPoints(New Gem.Point2d(sink.X, sink.Y), Math.PI, 10)) Then
                                If RECURSOS.taDentro(Comandos.oSurface_Shared, DRENAGEM.PolarPoints(New Gem.Point2d(sink.X, sink.Y), (3 * Math.PI / 2), 10)) Then
                                    Alagamento(sink, RaioMax / 10, Aut.Colors.Color.FromRgb(255, 0, 0), "drops")

                                End If
                            End If
                        End If
                    End If
                End If
                'Marca o ponto de saída
                If chkSaida.Checked Then

                    ' The cyan point is appended to model space. Its id, read back with EntLast as
                    ' the most recently appended entity, goes into ExtremidadesWaterdrops for
                    ' later erasure.
                    Dim DBPnt As New Db.DBPoint(sink)
                    DBPnt.SetDatabaseDefaults()
                    DBPnt.Color = Aut.Colors.Color.FromRgb(0, 255, 255)
                    btr.AppendEntity(DBPnt)
                    ts.AddNewlyCreatedDBObject(DBPnt, True)
                    ' The reset sites renew PPOCAS but not QPOCAS, so QPOCAS is cleared when the
                    ' first new sink arrives; this keeps the two lists index-aligned. After a
                    ' reset, sink A gets PPOCAS(0) with QPOCAS(0) = 1, and a second drop ending at
                    ' A makes QPOCAS(0) = 2.
                    If PPOCAS.Count = 0 Then QPOCAS.Clear()
                    PPOCAS.Add(sink)
                    QPOCAS.Add(1)
                    ExtremidadesWaterdrops.Add(Aut.Internal.Utils.EntLast)
                End If

            Else
                QPOCAS(PPOCAS.IndexOf(sink)) = QPOCAS(PPOCAS.IndexOf(sink)) + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Casts 36 rays from Pt, one every 10 degrees from 0 to 350, and walks each outward in
    ''' 0.1-unit steps. A walk stops at the first point lower than Pt or when taDentro fails. Each
    ''' first lower point is stored at Pt's elevation in vPontos, and the shortest such distance is
    ''' kept in MENOR. A red marker of radius Forca is then drawn at Pt as a "drops" entity. If Pt
    ''' fails taDentro nothing is drawn, and runtime exceptions appear in a message box.
    ''' </summary>
    Public Sub map_lagoa(oSurface As Autodesk.Civil.DatabaseServices.TinSurface, Pt As Gem.Point2d, Forca As Double)
        Try
            Dim vPontos As New List(Of Gem.Point3d)
            Dim alturaPTO As Double

            If RECURSOS.taDentro(oSurface, Pt) Then
                Dim angulo As Integer
                alturaPTO = oSurface.FindElevationAtXY(Pt.X, Pt.Y)
                Dim MENOR As Double = 99999999
                For angulo = 0 To 350 Step 10
                    ' Dividing by 180 and multiplying by π turns degrees into radians, so 90
                    ' becomes π/2.
                    Dim rad As Double = angulo / 180 * Math.PI
                    Dim PtoDistanciaEmX As Double = 0.1
                    Dim PtoTeste As Gem.Point2d = DRENAGEM.PolarPoints(Pt, rad, PtoDistanciaEmX)
                    Dim Dentro As Boolean = RECURSOS.taDentro(oSurface, PtoTeste)
                    ' Each step costs one taDentro test and one elevation lookup. A lower point 50
                    ' units away therefore takes about 500 steps along that ray.
                    Do While Dentro = True
                        If oSurface.FindElevationAtXY(PtoTeste.X, PtoTeste.Y) < alturaPTO Then
                            ' The Contains test keeps the same point from being stored twice.
                            If Not vPontos.Contains(New Gem.Point3d(PtoTeste.X, PtoTeste.Y, alturaPTO)) Then
                                vPontos.Add(New Gem.Point3d(PtoTeste.X, PtoTeste.Y, alturaPTO))
                                If Pt.GetDistanceTo(PtoTeste) < MENOR Then
                                    MENOR = Pt.GetDistanceTo(PtoTeste)
                                End If
                            End If
                            ' The ray ends at its first lower point, so only the nearest drop in
                            ' elevation along each direction counts.
                            Dentro = False
                            Exit Do
                        Else
                            PtoDistanciaEmX = PtoDistanciaEmX + 0.1
                            PtoTeste = DRENAGEM.PolarPoints(Pt, rad, PtoDistanciaEmX)
                            Dentro = RECURSOS.taDentro(oSurface, PtoTeste)
                        End If
                    Loop
                Next
                Alagamento(New Gem.Point3d(Pt.X, Pt.Y, alturaPTO), Forca, Aut.Colors.Color.FromRgb(255, 0, 0), "drops")
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a filled ring centred on Pt with radius Raio and colour Cor in model space, in its own
    ''' transaction, and records its id according to Tipo. The two vertices at Pt.X ± Raio have
    ''' bulge 1, which makes each segment a half-circle, and closing the polyline completes a circle
    ''' of radius Raio. A constant width of |Raio| spreads the band from Raio / 2 to 1.5 Raio, so
    ''' Raio = 10 covers radii 5 to 15. When called while another transaction is open, this
    ''' transaction is nested inside it.
    ''' </summary>
    Public Sub Alagamento(Pt As Gem.Point3d, Raio As Double, Cor As Aut.Colors.Color, Tipo As String)
        'Insere polilinha de ponto alto
        Dim acDb As Aut.DatabaseServices.Database = Aut.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

        Using tr As Aut.DatabaseServices.Transaction = acDb.TransactionManager.StartTransaction
            Dim bt As Aut.DatabaseServices.BlockTable = tr.GetObject(acDb.BlockTableId, Db.OpenMode.ForRead)
            Dim btr As Aut.DatabaseServices.BlockTableRecord = tr.GetObject(bt(Db.BlockTableRecord.ModelSpace), Db.OpenMode.ForWrite)

            Dim pl As New Db.Polyline(2)
            ' Only X and Y of Pt are used, so the ring keeps the polyline's default elevation.
            pl.AddVertexAt(0, New Gem.Point2d(Pt.X + Raio, Pt.Y), 1, 0, 0)
            pl.AddVertexAt(1, New Gem.Point2d(Pt.X - Raio, Pt.Y), 1, 0, 0)
            pl.Closed = True
            pl.ConstantWidth = Math.Abs(Raio)
            pl.Color = Cor

            btr.AppendEntity(pl)
            tr.AddNewlyCreatedDBObject(pl, True)

            ' Tipo is compared as an exact, case-sensitive string. "vMaior", "vMenor" and "drops"
            ' each pick a collection; any other value draws the ring without recording its id.
            If Tipo = "vMaior" Then
                Me.ptsAltos.Add(Aut.Internal.Utils.EntLast)
            End If

            If Tipo = "vMenor" Then
                Me.ptsBaixos.Add(Aut.Internal.Utils.EntLast)
            End If

            If Tipo = "drops" Then
                drops_shared.Add(Aut.Internal.Utils.EntLast)
            End If

            tr.Commit()
        End Using
    End Sub

    Public ptsAltos As Db.ObjectIdCollection
    Public ptsBaixos As Db.ObjectIdCollection


    Private Sub NGrid_ValueChanged(sender As Object, e As EventArgs) Handles nGrid.ValueChanged

    End Sub

    ''' <summary>
    ''' Erases the preview drops and outlet points and commits before closing the dialog, so the
    ''' erasures persist. It then runs AgkSChuQua, which asks for the spacing on the command line.
    ''' </summary>
    Private Sub BtnEspTela_Click(sender As Object, e As EventArgs) Handles btnEspTela.Click

        Using ts As Db.Transaction =
        Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using

        Me.Close()

        AgkSChuQua()

    End Sub


    ''' <summary>
    ''' Samples waterdrops over the first surface listed by the Civil document, not the shared one,
    ''' at a spacing the user types on the command line. The prompt rejects empty, zero and negative
    ''' input, so the spacing is positive when it divides the extents. Drop polylines go only into
    ''' the local objectIdsFull, so the form's erase loops never reach them. The flood markers drawn
    ''' through markSinks still enter drops_shared. If the drawing has no surfaces, a message is
    ''' written and the transaction is committed unchanged.
    ''' </summary>
    Public Sub AgkSChuQua()
        Dim cdoc As Civil.CivilDocument = Civil.CivilApplication.ActiveDocument
        Dim doc As Ap.Document = Cad.DocumentManager.MdiActiveDocument
        Dim ed As Edi.Editor = doc.Editor
        Dim acDb As Db.Database = doc.Database
        Dim RECURSOS As New Comandos()

        Dim grid_tela As New Edi.PromptDistanceOptions(vbLf & "Grid size: ")
        grid_tela.AllowNone = False
        grid_tela.AllowZero = False
        grid_tela.AllowNegative = False
        Dim ok As Double = ed.GetDistance(grid_tela).Value.ToString

        Using ts As Db.Transaction = Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
            Try

                Dim oSurfaceIds As Db.ObjectIdCollection

                oSurfaceIds = cdoc.GetSurfaceIds

                If oSurfaceIds.Count > 0 Then
                    Cursor.Current = Cursors.WaitCursor

                    Dim oObjectId As Db.ObjectId
                    ' The first id is opened and assigned as a TIN surface. A surface of another
                    ' type raises an exception, which the handler below reports.
                    oObjectId = oSurfaceIds.Item(0)
                    Dim oSurface As Autodesk.Civil.DatabaseServices.TinSurface =
                        oObjectId.GetObject(Aut.DatabaseServices.OpenMode.ForWrite)

                    Dim GeneralProp As Autodesk.Civil.DatabaseServices.GeneralSurfaceProperties
                    GeneralProp = oSurface.GetGeneralProperties
                    Dim min_max As Autodesk.AutoCAD.DatabaseServices.Extents3d = oSurface.Bounds
                    Dim maxPt As Gem.Point3d = min_max.MaxPoint
                    Dim minPt As Gem.Point3d = min_max.MinPoint
                    Dim DX, DY As Double

                    DX = Math.Abs((maxPt.X - minPt.X))
                    DY = Math.Abs((maxPt.Y - minPt.Y))


                    Dim Ncolunas_teste As Integer
                    Dim Nlinhas_teste As Integer
                    ' Counts follow the same rule as in Simula_Chuva_Amostra. Extents of 1000 by
                    ' 600 with spacing 50 give columns 0 to 21 and rows 0 to 13.
                    Ncolunas_teste = System.Convert.ToInt32(Math.Truncate(DX / ok)) + 1
                    Nlinhas_teste = System.Convert.ToInt32(Math.Truncate(DY / ok)) + 1

                    Dim objectIdsFull As New Db.ObjectIdCollection

                    Dim btTest As Db.BlockTable = ts.GetObject(acDb.BlockTableId, Db.OpenMode.ForRead)

                    Dim X, Y As Double
                    Dim Pt2d As Gem.Point2d

                    Dim btrTest_2 As Db.BlockTableRecord = ts.GetObject(btTest(Db.BlockTableRecord.ModelSpace), Db.OpenMode.ForWrite)

                    Dim incremento As Double = Math.Truncate(oSurface.Triangles.Count / 5000)

                    X = minPt.X
                    Y = minPt.Y
                    Pt2d = New Gem.Point2d(X, Y)

                    For col As Integer = 0 To Ncolunas_teste Step 1
                        For lin As Integer = 0 To Nlinhas_teste Step 1
                            Pt2d = New Gem.Point2d(X + ok * col, Y + ok * lin)

                            If RECURSOS.taDentro(oSurface, Pt2d) Then
                                Dim objectIds As Db.ObjectIdCollection = oSurface.Analysis.CreateWaterdrop(Pt2d, Autodesk.Civil.WaterdropObjectType.Polyline2D)
                                For Each dentro As Db.ObjectId In objectIds
                                    objectIdsFull.Add(dentro)
                                Next

                                ' The drop styling follows the current state of chkTema.
                                markSinks(ts, filterSinks(objectIds, calculateLongestWaterDrop(objectIds), chkTema.Checked))

                            End If
                        Next
                    Next

                    Cursor.Current = Cursors.Default
                Else
                    ed.WriteMessage(I18n.TXT("@cmd_string64"))
                End If
                ts.Commit()
            Catch ex As Exception
                ed.WriteMessage(I18n.TXT("@cmd_string29") _
                                    & "J3 {0}", ex.Message)
                ts.Abort()
            End Try
        End Using


    End Sub
    ''' <summary>
    ''' Returns True when GetParameterAtPoint accepts the point and False when it throws; AutoCAD
    ''' only accepts points on the curve. The parameter value is discarded. The function has no
    ''' declared type, so the Boolean comes back as Object.
    ''' </summary>
    Public Function tanaBorda(Borda As Db.Polyline3d, ponto As Gem.Point3d)

        Dim dist As Double

        Try
            dist = Borda.GetParameterAtPoint(ponto)

            Return True

        Catch f As Exception

            Return False

        End Try
    End Function


    ''' <summary>
    ''' Tema sets width and transparency when the drops are created, so existing drops are restyled
    ''' by erasing them and the outlet points and rerunning with the stored ESP, MIN, DX and DY. The
    ''' checkbox and value handlers below follow the same erase-then-rerun pattern.
    ''' </summary>
    Private Sub ChkTema_CheckedChanged(sender As Object, e As EventArgs) Handles chkTema.CheckedChanged
        Using ts As Db.Transaction =
        Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                ' Each id is opened for write through the top transaction and erased. The
                ' collections are then replaced so the rerun starts empty.
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using

        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    ''' <summary>
    ''' The radius box can only be edited while flood markers are enabled. The rerun then draws or
    ''' leaves out the red markers at sinks.
    ''' </summary>
    Private Sub ChkAlaga_CheckedChanged(sender As Object, e As EventArgs) Handles chkAlaga.CheckedChanged
        If chkAlaga.Checked Then
            RaioAlaga.Enabled = True
        Else
            RaioAlaga.Enabled = False
        End If
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    ''' <summary>
    ''' Toggling outlet points also changes how markSinks treats duplicates, because PPOCAS only
    ''' fills while outlet points are drawn.
    ''' </summary>
    Private Sub ChkSaida_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaida.CheckedChanged
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    Private Sub TrackBar1_Scroll_1(sender As Object, e As EventArgs)

    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' The simplification inputs follow this checkbox. The rerun switches sampling between the
    ''' surface and a simplified temporary copy.
    ''' </summary>
    Private Sub ChkSimp_CheckedChanged(sender As Object, e As EventArgs) Handles chkSimp.CheckedChanged
        pctSimp.Enabled = chkSimp.Checked
        dvSimp.Enabled = chkSimp.Checked
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    ''' <summary>
    ''' The rerun fires when focus leaves the percentage box, not on every change, so entering a
    ''' value triggers a single simulation.
    ''' </summary>
    Private Sub PctSimp_Leave(sender As Object, e As EventArgs) Handles pctSimp.Leave
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    Private Sub DvSimp_ValueChanged(sender As Object, e As EventArgs) Handles dvSimp.ValueChanged

    End Sub

    ''' <summary>
    ''' Like the percentage box, the elevation-change limit takes effect when the control loses
    ''' focus; DvSimp_ValueChanged does nothing.
    ''' </summary>
    Private Sub DvSimp_Leave(sender As Object, e As EventArgs) Handles dvSimp.Leave
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub


    ''' <summary>
    ''' The dialog stays disabled while MELROVAN.Form1.Classifica_Enxurrada_OC works on the ids in
    ''' drops_shared. It is then re-enabled and the screen is refreshed.
    ''' </summary>
    Private Sub BtnEnxurrada_Click(sender As Object, e As EventArgs) Handles btnEnxurrada.Click
        Dim doc As Ap.Document = Cad.DocumentManager.MdiActiveDocument
        Dim acDb As Db.Database = doc.Database
        Dim ed As Edi.Editor = doc.Editor
        Dim this As SCHUVA = Me
        this.Enabled = False

        Cursor.Current = Cursors.WaitCursor
        MELROVAN.Form1.Classifica_Enxurrada_OC(drops_shared, True)
        Cursor.Current = Cursors.Default
        this.Enabled = True
        ed.UpdateScreen()
    End Sub

    ''' <summary>
    ''' chkLegFlood is unchecked first, so OK will not queue the legend command after ApagaEnxurrada
    ''' has run.
    ''' </summary>
    Private Sub BtnLimpar_Click(sender As Object, e As EventArgs) Handles btnLimpar.Click
        Dim doc As Ap.Document = Cad.DocumentManager.MdiActiveDocument
        Dim acDb As Db.Database = doc.Database
        Dim ed As Edi.Editor = doc.Editor
        Dim this As SCHUVA = Me
        this.Enabled = False
        chkLegFlood.Checked = False
        Cursor.Current = Cursors.WaitCursor
        MELROVAN.Form1.ApagaEnxurrada()
        Cursor.Current = Cursors.Default
        this.Enabled = True
        ed.UpdateScreen()
    End Sub

    ''' <summary>
    ''' The rerun reads this checkbox and adds or removes the elevation bands and the boundary high
    ''' and low markers.
    ''' </summary>
    Private Sub chkElevacoes_CheckedChanged(sender As Object, e As EventArgs) Handles chkElevacoes.CheckedChanged
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    ''' <summary>
    ''' The rerun writes slope-arrow visibility into the surface style from this checkbox.
    ''' </summary>
    Private Sub chkSetaEscoa_CheckedChanged(sender As Object, e As EventArgs) Handles chkSetaEscoa.CheckedChanged
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    ''' <summary>
    ''' RaioMax is kept at ten times the box value, the inverse of the division by 10 in Load. A
    ''' value of 12 gives RaioMax = 120 and markers of radius 12.
    ''' </summary>
    Private Sub RaioAlaga_ValueChanged(sender As Object, e As EventArgs) Handles RaioAlaga.ValueChanged
        RaioMax = RaioAlaga.Value * 10
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
    End Sub

    ''' <summary>
    ''' Index 0 ("---") leaves the slider alone. Items 1 to 4 load lintensidades(index - 1) into the
    ''' slider and rerun the preview. In every case Save is shown again and the tick is hidden.
    ''' </summary>
    Private Sub cbIntensidade_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbIntensidade.SelectedIndexChanged

        If cbIntensidade.SelectedIndex > 0 Then
            atu_cbintensidade()
            bIntensidade.Value = lintensidades(cbIntensidade.SelectedIndex - 1)
            Atu_chuva_preview()
        End If

        btnSave.Visible = True
        imgTick.Visible = False
    End Sub
    ''' <summary>
    ''' Keeps Save disabled until the slider is moved while a preset is selected.
    ''' </summary>
    Public Sub atu_cbintensidade()
        btnSave.Enabled = False
    End Sub
    ''' <summary>
    ''' Loads the selected preset, if any, then reruns the preview; the rerun also happens for index
    ''' 0.
    ''' </summary>
    Private Sub btnSet_Click(sender As Object, e As EventArgs)
        If cbIntensidade.SelectedIndex > 0 Then
            bIntensidade.Value = lintensidades(cbIntensidade.SelectedIndex - 1)

        End If
        Atu_chuva_preview()
    End Sub

    ''' <summary>
    ''' Returns the largest Length among the polylines, or 0 for an empty collection; lengths 120,
    ''' 400 and 80 give 400. Opening goes through the top transaction, so the caller's transaction
    ''' must be open.
    ''' </summary>
    Public Function calculateLongestWaterDrop(drops As Db.ObjectIdCollection) As Double
        Dim longest As Double = 0

        For Each objId As Db.ObjectId In drops
            Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForRead), Db.Polyline)
            longest = If(drop.Length > longest, drop.Length, longest)
        Next

        Return longest
    End Function


    ''' <summary>
    ''' Writes the slider value under the selected preset's registry name and into the cache, so the
    ''' next Load and the next selection both return it. Index 0 writes nothing but still swaps Save
    ''' for the tick.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If cbIntensidade.SelectedIndex = 1 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Fraca", bIntensidade.Value)
            lintensidades(0) = bIntensidade.Value
        End If
        If cbIntensidade.SelectedIndex = 2 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Moderada", bIntensidade.Value)
            lintensidades(1) = bIntensidade.Value
        End If
        If cbIntensidade.SelectedIndex = 3 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Forte", bIntensidade.Value)
            lintensidades(2) = bIntensidade.Value
        End If
        If cbIntensidade.SelectedIndex = 4 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Teltano\AgroCAD", "Violenta", bIntensidade.Value)
            lintensidades(3) = bIntensidade.Value
        End If
        btnSave.Visible = False
        imgTick.Visible = True

    End Sub

    Private Sub BIntensidade_ValueChanged(sender As Object, e As EventArgs) Handles bIntensidade.ValueChanged, bIntensidade.Scroll

    End Sub

    ''' <summary>
    ''' The checkbox is read before Close. "(legflood) " is queued to run as a LISP call once
    ''' control returns to AutoCAD, with the trailing space acting as Enter. The preview entities
    ''' stay in the drawing.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Dim flag As Boolean
        flag = chkLegFlood.Checked
        Me.Close()
        If flag Then
            Cad.DocumentManager.MdiActiveDocument.SendStringToExecute("(legflood) ", False, True, False)
        End If
    End Sub

    Private Sub BIntensidade_Scroll(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' The preview is recomputed only when the mouse is released, because the scroll handlers are
    ''' empty. Save is enabled only with a preset selected, so the new value has a target.
    ''' </summary>
    Private Sub BIntensidade_MouseUp(sender As Object, e As MouseEventArgs) Handles bIntensidade.MouseUp
        imgTick.Visible = False
        btnSave.Visible = True
        btnSave.Enabled = False
        If cbIntensidade.SelectedIndex > 0 Then
            btnSave.Enabled = True
        End If
        Atu_chuva_preview()
    End Sub
    ''' <summary>
    ''' Erases the current drops, then disables the slider, OK, Cancel and nGrid during the run so
    ''' no other event starts a simulation. It then maps the slider to ESP and reruns. A slider
    ''' value of 0 skips the simulation and only sets nGrid to MENORGRID.
    ''' </summary>
    Public Sub Atu_chuva_preview()
        Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using
        bIntensidade.Enabled = False
        btnOk.Enabled = False
        btnCancel.Enabled = False
        nGrid.Enabled = False

        If bIntensidade.Value > 0 Then

            ' With MENORGRID = 20 and Passo = 0.8, slider 90 gives ESP = 20 + 10 * 0.8 = 28, a
            ' denser grid than the 88 produced by the starting value.
            ESP = MENORGRID + (100 - bIntensidade.Value) * Passo
            nGrid.Value = Convert.ToInt32(Math.Truncate(ESP))
            Dim this As SCHUVA = Me
            ' The whole form is disabled for the duration of the rerun.
            this.Enabled = False
            Simula_Chuva_Amostra(ESP, Comandos.oSurface_Shared, MIN, DX, DY)
            this.Enabled = True
            bIntensidade.Enabled = True
            btnOk.Enabled = True
            btnCancel.Enabled = True
        Else
            nGrid.Value = Convert.ToInt32(Math.Truncate(MENORGRID)).ToString
            Using ts As Db.Transaction =
              Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
                Try
                    If drops_shared.Count > 0 Then
                        For Each objId As Db.ObjectId In drops_shared
                            Dim drop As Db.Polyline3d = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline3d)
                            drop.Erase()
                        Next
                        drops_shared = New Db.ObjectIdCollection
                    End If
                    ts.Commit()
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ts.Abort()
                End Try
            End Using
            bIntensidade.Enabled = True
            btnOk.Enabled = True
            btnCancel.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Hides the Elevations and SlopeArrows plan displays in the shared surface's style, erases
    ''' every preview drop, flood marker and outlet point, then closes the dialog. All of it happens
    ''' in one transaction, so a runtime exception aborts the style change together with the
    ''' erasures.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Using ts As Db.Transaction =
            Cad.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim cdoc As Civil.CivilDocument = Civil.CivilApplication.ActiveDocument
                Dim sid As Db.ObjectId
                sid = cdoc.Styles.SurfaceStyles.Item(Comandos.oSurface_Shared.StyleName)
                Dim dstyle As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle =
                    sid.GetObject(Db.OpenMode.ForWrite)
                dstyle.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.Elevations).Visible = False
                dstyle.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.SlopeArrows).Visible = False

                If drops_shared.Count > 0 Then
                    For Each objId As Db.ObjectId In drops_shared
                        Dim drop As Db.Polyline = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.Polyline)
                        drop.Erase()
                    Next
                    drops_shared = New Db.ObjectIdCollection
                End If

                If ExtremidadesWaterdrops.Count > 0 Then
                    For Each objId As Db.ObjectId In ExtremidadesWaterdrops
                        Dim DBPoint_pto As Db.DBPoint
                        DBPoint_pto = TryCast(objId.GetObject(Db.OpenMode.ForWrite), Db.DBPoint)
                        DBPoint_pto.Erase()
                    Next
                    ExtremidadesWaterdrops = New Db.ObjectIdCollection
                    PPOCAS = New Gem.Point3dCollection
                End If
                ts.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ts.Abort()
            End Try
        End Using

        Me.Close()

    End Sub

End Class
