' Chooses between two candidate points by comparing their direction toward a reference point with
' a given angle. Directions are normalised to radians in [0, 2π).
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices

Friend Class Utils

    ''' <summary>
    ''' Picks the candidate whose direction toward PC differs from angPC by nearest to π; e.g. angPC
    ''' = 0, ang01 = π, ang02 = π/2 gives 0 versus π/2, so P1. Differences are not wrapped around
    ''' 2π, and ties return P2.
    ''' </summary>
    Public Shared Function AnguloMenosFechado(ByVal angPC As Double, ByVal PC As Point3d, ByVal P1 As Point3d, ByVal P2 As Point3d) As Point3d
        Dim resp As New Point3d()
        Dim ang01 As Double = CalculaAngulo(P1, PC)
        Dim ang02 As Double = CalculaAngulo(P2, PC)
        Dim dif01 As Double = Math.Abs(angPC - ang01)
        Dim dif02 As Double = Math.Abs(angPC - ang02)
        Dim dif11 As Double = Math.Abs(Math.PI - dif01)
        Dim dif22 As Double = Math.Abs(Math.PI - dif02)
        If Math.Abs(Math.PI - dif01) < Math.Abs(Math.PI - dif02) Then
            resp = P1
        Else
            resp = P2
        End If
        Return resp
    End Function

    ''' <summary>
    ''' atan2 gives (−π, π]; e.g. dx = 0, dy = −1 gives −90°, plus 360 is 270°, returned as 3π/2.
    ''' </summary>
    Private Shared Function CalculaAngulo(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
        Dim dy As Double = P2.Y - P1.Y
        Dim dx As Double = P2.X - P1.X
        Dim resp As Double = rad2deg(System.Math.Atan2(dy, dx))
        If resp < 0 Then
            resp += 360
        End If
        Return deg2rad(resp)
    End Function

    Friend Shared Function deg2rad(ByVal deg As Double) As Double
        Return deg * System.Math.PI / 180.0
    End Function

    Friend Shared Function rad2deg(ByVal rad As Double) As Double
        Return rad / System.Math.PI * 180.0
    End Function

End Class
