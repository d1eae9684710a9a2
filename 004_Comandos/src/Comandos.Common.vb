Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.Civil.DatabaseServices

Partial Public Class Comandos

    ' Culture of the texts read from the Idioma resources (DRENAGEM.TXT, STATS.TXT).
    Friend Shared myCultureInfo As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)

    ''' <summary>
    ''' Builds steps even elevation bands from the surface minimum to its maximum, coloured by ACI
    ''' startColor, startColor + 2, and so on (the elevation twin of CalculateSlopeRegions).
    ''' </summary>
    Friend Shared Function CalculateElevationRegions(ByVal surface As TinSurface, ByVal steps As Integer, ByVal startColor As Short) As SurfaceAnalysisElevationData()
        Dim minElevation As Double = surface.GetGeneralProperties().MinimumElevation
        Dim elevationStep As Double = (surface.GetGeneralProperties().MaximumElevation - minElevation) / steps

        Dim regions As SurfaceAnalysisElevationData() = New SurfaceAnalysisElevationData(steps - 1) {}
        For idx As Integer = 0 To steps - 1
            regions(idx) = New SurfaceAnalysisElevationData()
            regions(idx).MinimumElevation = minElevation + elevationStep * idx
            regions(idx).MaximumElevation = minElevation + elevationStep * (idx + 1)
            regions(idx).Scheme = Color.FromColorIndex(ColorMethod.ByAci, CShort(startColor + idx * 2))
        Next
        Return regions
    End Function

    ' The other part of MyApplication: start and end of the plug-in, and the drawing helpers its commands call.
    Partial Public NotInheritable Class MyApplication

        ' Loads the texts of the user interface when the host loads the plug-in.
        Public Sub Initialize() Implements IExtensionApplication.Initialize
            AGK_Translation_Loader.I18n.Load()
        End Sub

        Public Sub Terminate() Implements IExtensionApplication.Terminate
        End Sub

        ' Editor of the active drawing.
        Private Shared ReadOnly Property AcadEditor As Editor
            Get
                Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
            End Get
        End Property

        Private Shared Sub faz_poly(ByVal LPTS As List(Of Point3d), ByVal LAYER As String)
            DRENAGEM.faz_poly(LPTS, LAYER)
        End Sub

        Private Shared Sub faz_poly_fechada(ByVal LPTS As List(Of Point3d), ByVal LAYER As String)
            DRENAGEM.faz_poly_fechada(LPTS, LAYER)
        End Sub

    End Class
End Class
