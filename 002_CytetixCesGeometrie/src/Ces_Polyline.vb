' Returns a lightweight Polyline for an entity: a Polyline2d is opened for write and converted,
' and anything else is cast directly.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class Ces_Polyline
    Public Shared Function ConvertPoly(ByVal Obj As Entity) As Polyline
        Dim Ref As New Polyline
        If TypeOf Obj Is Polyline2d Then
            Dim Obj2d As Polyline2d = Obj
            Obj2d.UpgradeOpen()
            Ref.ConvertFrom(Obj2d, True)
        Else
            Ref = Obj
        End If
        Return Ref
    End Function
End Class
