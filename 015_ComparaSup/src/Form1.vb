' Compares a planned and an executed application map, each stored as a polygon shapefile.
' Form1_Load reads both shapefile paths from a fixed list file and fills the two combo boxes with
' their column names. The chosen columns land in Campo_Planejado and Campo_Executado, and the
' Refinamento trackbar sets Refina; Button4_Click reads all three. That handler splits both layers
' into the same grey-shaded value bands and renders each layer to a PNG. JuntaImagens then places
' the two images side by side, and ComparaPlEx recolors every pixel by the grey difference between
' them. Buttons 1 to 3 are separate shapefile conversions on fixed paths.
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports DotSpatial.Symbology
Imports DotSpatial.Projections
Imports DotSpatial.Controls
Imports System.Math

Public Class Form1

    ''' <summary>
    ''' Turns the polygons of every shapefile in the list file into one set of 3D points. Each point
    ''' is a feature's centroid, with that row's calcario value as Z, and the set is saved to a
    ''' fixed shapefile.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim caminho As String = "C:\Teltano\AgroCAD\Dados\transf-shp.txt"
        Dim linha As String

        If IO.File.Exists(caminho.Replace("\", IO.Path.DirectorySeparatorChar)) Then
            Dim reader As New IO.StreamReader(caminho, System.Text.Encoding.Default)

            Dim fs As New FeatureSet
            Dim nova_fs As IFeatureSet = New FeatureSet
            ' Each line of the list file is treated as one shapefile path. The points from all of
            ' them build up in nova_fs, which is saved once after the loop.
            While reader.Peek <> -1
                linha = reader.ReadLine
                fs.FillAttributes()
                fs = FeatureSet.Open(linha)
                Dim dr As DataTable = fs.DataTable
                Dim fl As FeatureList = fs.Features
                MsgBox("inicio")
                ' Marks the output set as carrying Z values, so the ponto.Z assigned below belongs
                ' to each point.
                nova_fs.CoordinateType = CoordinateType.Z
                Dim i As Integer
                ' Rows and features are paired by index i, so the attribute table and the feature
                ' list must have the same order and length.
                For i = 0 To dr.Rows.Count - 1
                    Dim ponto As IBasicPoint = New DotSpatial.Topology.Point
                    Dim y = dr.Rows(i).Item("calcario")
                    ponto.X = fl(i).Centroid.Coordinates(0).X
                    ponto.Y = fl(i).Centroid.Coordinates(0).Y
                    ponto.Z = y
                    nova_fs.Features.Add(ponto)
                Next

            End While
            nova_fs.SaveAs("f:\\Valreto PTS.shp", True)
            nova_fs.Close()
            MsgBox("fim")
        Else
            MsgBox("O arquivo indicado não existe!")
        End If


    End Sub

    Private Sub OpenFileDialog1_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs)

    End Sub

    Private Sub OpenFileDialog1_FileOk_1(sender As Object, e As System.ComponentModel.CancelEventArgs)

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim areas As New FeatureSet
        areas = FeatureSet.Open("f:\valreto\Galrevan Gleba 01 - Calcário Pt 1.shp")
        ' UnionShapes with ShapeRelateType.All merges the shapes of the opened layer. The result
        ' is written only if the user confirms the save dialog; cancelling returns without saving.
        Dim fs As IFeatureSet = areas.UnionShapes(ShapeRelateType.All)

        Dim Dialog As New SaveFileDialog
        Dialog.Filter = "*Shapefiles (*.shp)|*.shp"
        If Dialog.ShowDialog <> DialogResult.OK Then Return
        fs.SaveAs(Dialog.FileName, True)

    End Sub


    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim caminho As String = "C:\Teltano\AgroCAD\Dados\transf-shp.txt"

        Dim areas2 As New FeatureSet
        areas2 = FeatureSet.Open("f:\\Galrevan Gleba 01 - Gesso Pt 01.shp")
        Dim areas As New FeatureSet
        areas = FeatureSet.Open("f:\\real.shp")


        ' The bounds are quoted as written in the filter. dc only decides whether to go on: the
        ' intersection below runs over all of areas2, not only the selected features.
        Dim dc As List(Of IFeature) = areas2.SelectByAttribute("[GESSO] >= '1000' and [GESSO] < '7000'")

        If (dc.Count > 0) Then
            ' FieldJoinType.All carries the attributes of both inputs into the saved result.
            Dim fi As IFeatureSet = areas2.Intersection(areas, FieldJoinType.All, Nothing)
            fi.SaveAs("C:\Teltano\AgroCAD\Dados\resultado.shp", True)
        End If

        MsgBox("Final")


    End Sub
    Function coral()
        Dim R As Integer
        R = CInt(Rnd(255))
        Return R
    End Function
    '============================ Botão Analisar =======================================
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' Needs Campo_Planejado, Campo_Executado and Refina to be set already. When it finishes,
        ' the handler closes the whole application with End, and it does so even if the list file
        ' is missing.
        Dim Arr_Campo_Plan As List(Of String) = New List(Of String)
        Dim Arr_Campo_Exe As List(Of String) = New List(Of String)
        Dim Arr_Filtro As List(Of String) = New List(Of String)
        Dim Arquivos As String = "C:\Teltano\AgroCAD\Dados\transf-shp.txt"
        Dim Arq_Plan As String
        Dim Arq_Exe As String
        Dim query_planejado As String
        Dim query_executado As String
        Dim cor As Integer
        Dim Val_Max_Pl As Double = 0
        Dim Val_Min_Pl As Double = 0
        Dim Val_Max As Double
        Dim Passo As Double
        Dim pp As PolygonSymbolizer
        Dim pe As PolygonSymbolizer

        If IO.File.Exists(Arquivos.Replace("\", IO.Path.DirectorySeparatorChar)) Then
            Dim reader As New IO.StreamReader(Arquivos, System.Text.Encoding.Default)

            Dim fs As New FeatureSet
            Dim nova_fs As New FeatureSet
            Dim nova_fsP As FeatureSet
            If reader.Peek <> -1 Then
                ' The first line is the planned layer and the second is the executed layer, the
                ' same order Form1_Load uses.
                Arq_Plan = reader.ReadLine
                Arq_Exe = reader.ReadLine
                Dim fsP As FeatureSet = New FeatureSet
                fsP = FeatureSet.Open(Arq_Plan)
                Dim fsE As FeatureSet = New FeatureSet
                fsE = FeatureSet.Open(Arq_Exe)
                Dim dr_plan As DataTable = fsP.DataTable
                Dim fl_plan As FeatureList = fsP.Features
                Dim dr_exe As DataTable = fsE.DataTable
                Dim fl_exe As FeatureList = fsE.Features


                '============================ Define Val_Max e Val_Min =======================================

                For i = 0 To dr_plan.Rows.Count - 1
                    ' Val_Max_Pl starts at 0 and is shared by both loops. After the second loop it
                    ' holds the largest value found in either layer, or 0 if no value is positive,
                    ' so both maps are shaded on one scale.
                    Dim pl = dr_plan.Rows(i).Item(Campo_Planejado)
                    pl = Convert.ToDouble(pl)

                    If pl > Val_Max_Pl Then
                        Val_Max_Pl = pl

                        If pl < Val_Min_Pl Then
                            Val_Min_Pl = pl

                        End If

                    End If
                Next
                For i = 0 To dr_exe.Rows.Count - 1
                    Dim ex = dr_exe.Rows(i).Item(Campo_Executado)
                    ex = Convert.ToDouble(ex)

                    If ex > Val_Max_Pl Then
                        Val_Max_Pl = ex

                        If ex < Val_Min_Pl Then
                            Val_Min_Pl = ex

                        End If

                    End If

                Next

                '============================ Compara valores Max Plan e Max Exe, deixando o Maior em Val_Max_Pl =======================================
                Val_Max = Abs(CInt(Val_Max_Pl - Val_Min_Pl))
                ' Example: with Val_Max_Pl 4000, Val_Min_Pl 0 and Refina 10, Val_Max is 4000 and
                ' Passo is 400. Arr_Filtro then gets Refina + 1 entries: 400, 800, …, 4400.
                Passo = (Val_Max / Refina)  'Refinamento
                For i = 0 To Refina 'Refinamento
                    Arr_Filtro.Add(Val_Min_Pl + (Passo * (i + 1)))
                Next


                ' j = 0 is skipped, so each list gets exactly Refina filters. For j = 1 to Refina
                ' − 1 the band is [Arr_Filtro(j−1), Arr_Filtro(j)), and j = Refina gives an open
                ' band from Arr_Filtro(Refina). In the example these are [400,800) through
                ' [3600,4000), then >= 4400. Index k means the same band in both lists.
                For j = 0 To Arr_Filtro.Count - 1
                    If j > 0 Then
                        If j < Arr_Filtro.Count - 1 Then
                            Arr_Campo_Plan.Add("[" & Campo_Planejado & "] >= " & "'" & Arr_Filtro.Item(j - 1) & "'" & " AND " & "[" & Campo_Planejado & "] < " & "'" & Arr_Filtro.Item(j) & "'")
                            Arr_Campo_Exe.Add("[" & Campo_Executado & "] >= " & "'" & Arr_Filtro.Item(j - 1) & "'" & " AND " & "[" & Campo_Executado & "] < " & "'" & Arr_Filtro.Item(j) & "'")
                        Else
                            Arr_Campo_Plan.Add("[" & Campo_Planejado & "] >= " & "'" & Arr_Filtro.Item(j) & "'")
                            Arr_Campo_Exe.Add("[" & Campo_Executado & "] >= " & "'" & Arr_Filtro.Item(j) & "'")

                        End If
                    End If
                Next

                '============================ Planejado =======================================
                nova_fsP = New FeatureSet
                ProgressBar1.Minimum = 0
                ' Each of the two loops below steps the bar once per filter, and each list holds
                ' Refina filters, so Refina * 2 is reached after both loops.
                ProgressBar1.Maximum = Refina * 2
                ProgressBar1.Value = 0
                pp = New PolygonSymbolizer
                Dim cont As Integer = 0
                '------- Cria os shapfiles de cada mancha de cor
                For Each query_planejado In Arr_Campo_Plan

                    ' A new symbolizer and a new feature set for each band, so each map layer gets
                    ' its own color and only that band's features.
                    pp = New PolygonSymbolizer
                    nova_fsP = New FeatureSet
                    nova_fsP.Projection = KnownCoordinateSystems.Geographic.World.WGS1984

                    '--------------primeira varredura (planejado) ----------------------
                    Dim fe As List(Of IFeature) = New List(Of IFeature)

                    fe = fsP.SelectByAttribute(query_planejado)

                    If (fe.Count > 0) Then

                        For Each dd As IFeature In fe

                            nova_fsP.AddFeature(dd)
                        Next

                        ' Every band is written to the same temp.shp and loaded from it as a new
                        ' Map1 layer at once, before the next band overwrites the file.
                        nova_fsP.SaveAs("C:\teltano\agrocad\dados\temp.shp", True)
                        Dim fl As IFeatureLayer = Map1.AddLayer("C:\teltano\agrocad\dados\temp.shp")


                        '--------------Segunda varredura (planejado) ----------------------
                        cor = CorFx(CDbl(Arr_Filtro(cont)), Val_Min_Pl, Val_Max_Pl)
                        ' cor comes from CorFx on Arr_Filtro(cont), which is the lower edge of
                        ' band cont for every band except the open last one. Equal R, G and B make
                        ' a grey that is darker for higher values: 400 gives 229 and 3600 gives 25
                        ' in the example.
                        pp.SetFillColor(Color.FromArgb(cor, cor, cor))
                        pp.SetOutline(Color.FromArgb(cor, cor, cor), 0)

                        fl.Symbolizer = pp
                    End If

                    ProgressBar1.Value = ProgressBar1.Value + 1
                    cont = cont + 1
                Next

                ' Zooms to all loaded bands first, then renders the map into a bitmap the size of
                ' the map frame and saves it as PLANEJADO.PNG.
                Map1.ZoomToMaxExtent()

                Dim b As New Bitmap(Map1.MapFrame.ImageRectangle.Width, Map1.MapFrame.ImageRectangle.Height)
                Map1.DrawToBitmap(b, Map1.ClientRectangle)
                Dim img As Image = b
                img.Save("C:\Teltano\AgroCAD\Dados\PLANEJADO.PNG".Replace("\", IO.Path.DirectorySeparatorChar), Imaging.ImageFormat.Png)

                '============================ Executado =======================================
                Map1.ClearLayers()
                ' cont restarts at 0, so the k-th executed band gets the same grey as the k-th
                ' planned band. This matching is what makes the later pixel comparison meaningful.
                cont = 0
                pe = New PolygonSymbolizer
                For Each query_executado In Arr_Campo_Exe

                    nova_fsP = New FeatureSet
                    pe = New PolygonSymbolizer
                    nova_fsP.Projection = KnownCoordinateSystems.Geographic.World.WGS1984

                    '--------------primeira varredura (executado) ----------------------
                    Dim fe As List(Of IFeature) = New List(Of IFeature)
                    fe = fsE.SelectByAttribute(query_executado)

                    If (fe.Count > 0) Then

                        For Each dd As IFeature In fe

                            nova_fsP.AddFeature(dd)
                        Next
                        nova_fsP.SaveAs("C:\teltano\agrocad\dados\temp.shp", True)
                        Dim fl As IFeatureLayer = Map1.AddLayer("C:\teltano\agrocad\dados\temp.shp")


                        '--------------Segunda varredura (Executado) ----------------------
                        cor = CorFx(CDbl(Arr_Filtro(cont)), Val_Min_Pl, Val_Max_Pl)
                        pe.SetFillColor(Color.FromArgb(cor, cor, cor))
                        pe.SetOutline(Color.FromArgb(cor, cor, cor), 0)

                        fl.Symbolizer = pe
                    End If

                    ProgressBar1.Value = ProgressBar1.Value + 1
                    cont = cont + 1
                Next

                ProgressBar1.Value = ProgressBar1.Maximum

                Map1.DrawToBitmap(b, Map1.ClientRectangle)
                img = b
                img.Save("C:\Teltano\AgroCAD\Dados\EXECUTADO.PNG".Replace("\", IO.Path.DirectorySeparatorChar), Imaging.ImageFormat.Png)
                ' JuntaImagens must run first, because ComparaPlEx reads the JUNTAS.PNG it writes.
                JuntaImagens()
                ComparaPlEx()
            End If
        End If


        End
    End Sub

    Function CorFx(Val As Double, Min As Double, Max As Double)
        Dim Cor As Integer

        ' Maps Val linearly onto 0–255 across Min..Max and inverts it, so Min gives 255 (white)
        ' and Max gives 0; CInt rounds halves to even. Values past Max go negative and Abs folds
        ' them back: 110% of the range gives 255 − 280 = −25, returned as 25. If Max equals Min,
        ' the division gives NaN or infinity and CInt throws OverflowException.
        Cor = Abs(255 - CInt(((Val - Min) / Abs(Max - Min)) * 255))

        Return Cor

    End Function

#Region "Comparar Diferenças"
    ''' <summary>
    ''' Shared by LockBitmap, ComparaPlEx and UnlockBitmap. Holds the locked pixel bytes, with each
    ''' row starting g_RowSizeBytes (the stride) after the previous one.
    ''' </summary>
    Public g_RowSizeBytes As Integer 'size one row of the bitmap
    Public g_PixBytes() As Byte 'location to store the pixel
    ''' <summary>
    ''' Kept between LockBitmap and UnlockBitmap, which need it to write back and release the lock.
    ''' The two calls must therefore be paired on the same bitmap.
    ''' </summary>
    Private m_BitmapData As BitmapData 'declare the bitmap data

    ''' <summary>
    ''' Locks the bitmap as 24bpp, three bytes per pixel in blue, green, red order, and copies
    ''' Stride × Height bytes out. Rows may carry padding beyond Width × 3. ReDim to FullBytes
    ''' creates one element more than is copied.
    ''' </summary>
    Public Sub LockBitmap(bm As Bitmap)
        Dim r As New Rectangle(0, 0, bm.Width, bm.Height)
        Dim FullBytes As Integer

        'lock the bitmap for reading and writing
        m_BitmapData = bm.LockBits(r, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb) 'note: 24bpp, 3 bytes each for R, G, and B

        'set the row size
        g_RowSizeBytes = m_BitmapData.Stride

        'set the total bytes
        FullBytes = m_BitmapData.Stride * m_BitmapData.Height

        'expand the global variable to the size needed
        ReDim g_PixBytes(FullBytes)

        'read the bits from the bitmap into the global variable
        Marshal.Copy(m_BitmapData.Scan0, g_PixBytes, 0, FullBytes)

    End Sub

    ''' <summary>
    ''' Copies the buffer back through the saved BitmapData and releases the lock. It then erases
    ''' g_PixBytes and clears m_BitmapData, so a second call without a new lock has nothing to work
    ''' on.
    ''' </summary>
    Public Sub UnlockBitmap(bm As Bitmap)
        Dim FullBytes As Integer

        'set the total bytes
        FullBytes = m_BitmapData.Stride * m_BitmapData.Height

        'copy the bits back into the bitmap    
        Marshal.Copy(g_PixBytes, 0, m_BitmapData.Scan0, FullBytes)

        'unlock the bitmap
        bm.UnlockBits(m_BitmapData)

        'clean up
        Erase g_PixBytes
        m_BitmapData = Nothing

    End Sub
    ''' <summary>
    ''' Reads JUNTAS.PNG, with the planned render on the left and the executed render 2500 px to its
    ''' right. Each left-half pixel is rewritten as a difference color, then only the left 2500 ×
    ''' 2500 square is saved as COMPARACAO.PNG.
    ''' </summary>
    Private Sub ComparaPlEx()
        Dim bmp As New Bitmap("C:\Teltano\AgroCAD\Dados\JUNTAS.PNG".Replace("\", IO.Path.DirectorySeparatorChar))
        Dim SrcRect As New Rectangle(0, 0, 2500, 2500)
        Dim pp As Integer
        Dim pe As Integer
        Dim pixP As Double = 0
        Dim pixE As Double = 0
        Dim pl As Integer

        Me.Cursor = Cursors.WaitCursor 'Displays the wait/hourglass Cursor  

        ' Get the current process.
        Dim currentProcess As Process = Process.GetCurrentProcess()

        'You can get total processor time like this:
        Dim tSpan As TimeSpan = currentProcess.TotalProcessorTime

        LockBitmap(bmp)

        Dim pos As Integer = 0
        For y = 0 To bmp.Height - 1
            For x = 0 To bmp.Width - 2
                pe = g_PixBytes(pos)
                ' 7500 bytes is 2500 pixels at 3 bytes each, the offset JuntaImagens put between
                ' the two images. pe takes the left (planned) byte and pp the right (executed)
                ' one. Only the blue byte is compared, which equals the grey level on the shaded
                ' bands.
                pp = g_PixBytes(pos + 7500)

                ' White (255) on the left means no planned band there, so the pixel stays white. A
                ' planned pixel with white on the right, where no executed band was drawn, becomes
                ' grey 200.
                If g_PixBytes(pos) <> 255 Then
                    If g_PixBytes(pos + 7500) <> 255 Then
                        ' pl is left grey minus right grey. Darker means a higher value, so a
                        ' negative pl means the planned value is higher and a positive pl means
                        ' the executed value is higher.
                        pl = pe - pp
                        ' Within ±50 the pixel is pure green, brightest at zero difference: pl =
                        ' 25 gives 255 − 128 = 127. Byte pos is blue, pos + 1 is green and pos + 2
                        ' is red.
                        If pl >= -50 And pl <= 50 Then
                            g_PixBytes(pos) = 0
                            g_PixBytes(pos + 1) = 255 - CInt((Math.Abs(pl) / 50) * 255)
                            g_PixBytes(pos + 2) = 0
                        ElseIf pl < -50 Then
                            g_PixBytes(pos) = 255 - CInt((Math.Abs(pl) / 255) * 255)
                            g_PixBytes(pos + 1) = 0
                            g_PixBytes(pos + 2) = 0
                        ElseIf pl > 50 And pl <= 100 Then
                            g_PixBytes(pos) = 0
                            g_PixBytes(pos + 1) = 255 - CInt((Math.Abs(pl) / 100) * 255)
                            g_PixBytes(pos + 2) = 255 - CInt((Math.Abs(pl) / 100) * 255)
                        Else
                            g_PixBytes(pos) = 0
                            g_PixBytes(pos + 1) = 0
                            g_PixBytes(pos + 2) = 255 - CInt((Math.Abs(pl) / 255) * 255)
                        End If
                    Else
                        g_PixBytes(pos) = 200
                        g_PixBytes(pos + 1) = 200
                        g_PixBytes(pos + 2) = 200
                    End If
                Else
                    g_PixBytes(pos) = 255
                    g_PixBytes(pos + 1) = 255
                    g_PixBytes(pos + 2) = 255
                End If

                pos = pos + 3 'skip 24bit - can be 4 (32bit) or 3 (24bit)

            Next
        Next
        UnlockBitmap(bmp)

        ' Only the left 2500 × 2500 square, now recolored, is copied to the output. bmp is
        ' disposed after that draw, inside the Using block.
        Dim bmpDest As New Bitmap(SrcRect.Width, SrcRect.Height)
        Using g As Graphics = Graphics.FromImage(bmpDest)
            g.DrawImage(bmp, New Rectangle(0, 0, SrcRect.Width, SrcRect.Height), SrcRect, GraphicsUnit.Pixel)
            bmp.Dispose()

            bmpDest.Save("C:\Teltano\AgroCAD\Dados\COMPARACAO.PNG".Replace("\", IO.Path.DirectorySeparatorChar))
        End Using

    End Sub

#End Region
    ''' <summary>
    ''' Pastes PLANEJADO.PNG at x = 0 and EXECUTADO.PNG at x = 2500 on a 5000 × 2500 canvas.
    ''' ComparaPlEx relies on this layout through its fixed 7500-byte offset.
    ''' </summary>
    Private Sub JuntaImagens()
        Dim bitmap1 As Graphics
        Dim finalImage As Image = New Bitmap(5000, 2500)
        bitmap1 = Graphics.FromImage(finalImage)
        bitmap1.DrawImage(Image.FromFile("C:\Teltano\AgroCAD\Dados\PLANEJADO.PNG".Replace("\", IO.Path.DirectorySeparatorChar)), New System.Drawing.Point(0, 0))
        bitmap1.DrawImage(Image.FromFile("C:\Teltano\AgroCAD\Dados\EXECUTADO.PNG".Replace("\", IO.Path.DirectorySeparatorChar)), New System.Drawing.Point(2500, 0))
        finalImage.Save("C:\Teltano\AgroCAD\Dados\JUNTAS.PNG".Replace("\", IO.Path.DirectorySeparatorChar), System.Drawing.Imaging.ImageFormat.Png)

    End Sub
    Public Sub New()

        ' Esta chamada é necessária para o designer.
        InitializeComponent()

        ' Adicione qualquer inicialização depois da chamada InitializeComponent().

    End Sub

    ''' <summary>
    ''' The list file's first two lines are the planned and executed shapefile paths, and the next
    ''' two are the labels shown for them. Button4_Click reads the same first two lines.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        '=======================   Popula 2 cmbboex para escolha da col no Grid   ==============================

        Dim caminho As String = "C:\Teltano\AgroCAD\Dados\transf-shp.txt"
        If IO.File.Exists(caminho.Replace("\", IO.Path.DirectorySeparatorChar)) Then
            Dim reader As New IO.StreamReader(caminho, System.Text.Encoding.Default)
            If reader.Peek <> -1 Then
                Dim linha As String = reader.ReadLine
                Dim linha2 As String = reader.ReadLine
                Dim linha3 As String = reader.ReadLine
                Dim linha4 As String = reader.ReadLine
                reader.Close()

                ' ReadLine returns Nothing past the end of the file, so the file needs all four
                ' lines for ToUpper to work here.
                shp_planejado.Text = "PLANEJADO:     " & linha3.ToUpper
                shp_executado.Text = "EXECUTADO:    " & linha4.ToUpper

                Dim fs As New FeatureSet
                fs = FeatureSet.Open(linha)
                Dim fs2 As New FeatureSet
                fs2 = FeatureSet.Open(linha2)

                '=================== Pega as colunas do  planejado ==================

                Dim dt As DataTable = fs.DataTable
                For i = 0 To dt.Columns.Count - 1
                    ' Column names are listed in upper case. The selected text becomes the field
                    ' name Button4_Click uses in row lookups and filter expressions.
                    cmp_plan.Items.Add(dt.Columns(i).ColumnName.ToUpper)
                Next

                '=================== Pega as colunas do  executado ==================
                Dim dt2 As DataTable = fs2.DataTable
                For i = 0 To dt2.Columns.Count - 1
                    cmp_exe.Items.Add(dt2.Columns(i).ColumnName.ToUpper)
                Next
            End If

        End If

    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' End closes the whole application immediately.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        End
    End Sub
    ''' <summary>
    ''' Set only by the two combo-box handlers below. Both stay Nothing until the user picks a
    ''' column, and Button4_Click reads them directly.
    ''' </summary>
    Dim Campo_Planejado As String
    Dim Campo_Executado As String

    Private Sub cmp_plan_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmp_plan.SelectedIndexChanged
        Campo_Planejado = cmp_plan.SelectedItem.ToString

    End Sub

    Private Sub cmp_exe_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmp_exe.SelectedIndexChanged
        Campo_Executado = cmp_exe.SelectedItem.ToString

    End Sub
    ''' <summary>
    ''' Number of value bands Button4_Click builds; it starts at 10 and follows the Refinamento
    ''' trackbar. At 0 no band filters are built, and at 1 only the open top band is built.
    ''' </summary>
    Dim Refina As Integer = 10
    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs) Handles Refinamento.Scroll
        val_ref.Text = Refinamento.Value
        Refina = Refinamento.Value
    End Sub
End Class
