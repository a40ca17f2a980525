Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Class Ces_Curve
    ''' <summary>
    ''' Test si un point 3D appartient à la courbe 3D
    ''' </summary>
    Public Shared Function IsPointOnCurve(ByVal ObjCurve As Curve, ByVal Pt As Point3d) As Boolean
        Dim ptInter As Point3d
        Try
            ' False keeps the curve unextended, so points beyond its ends fail.
            ptInter = ObjCurve.GetClosestPointTo(Pt, False)
            Return (ptInter - Pt).Length <= Tolerance.Global.EqualPoint
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
