' Gathers planar helper math: projecting a point onto a line, polar offsets, bulge from an
' included angle, direction angles and degree/radian conversion. It also gives reference points on
' a bounding box and the combined box of several entities. The box helpers work in X and Y and
' return points at Z = 0.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class Ces_Trigonométrique
    ''' <summary>
    ''' Projects Pt onto the infinite line through Lg: t = (V·(Pt - start)) / |V|² using X and Y
    ''' only, and the result is start + t*V. Example: line (0,0)-(10,0) and Pt (3,5) give t = 30/100
    ''' = 0.3 and the point (3,0). For a zero-length line den is zero and the result has non-finite
    ''' coordinates.
    ''' </summary>
    Public Shared Function Per_Lg_Point(ByVal Lg As Line, ByVal Pt As Point3d) As Point3d
        Dim debut As Point3d = Lg.StartPoint
        Dim V As Vector3d = debut.GetVectorTo(Lg.EndPoint)
        Dim num As Double = (V.X * (Pt.X - Lg.StartPoint.X)) + (V.Y * (Pt.Y - Lg.StartPoint.Y))
        Dim den As Double = ((V.X ^ 2.0) + (V.Y ^ 2.0))
        Return (Lg.StartPoint + ((num / den) * V))
    End Function
    ''' <summary>
    ''' Offsets basepoint by distance in the direction angle, in radians from the X axis, within the
    ''' XY plane only, keeping basepoint's Z; for example, (1,1) with pi/2 and 5 gives (1,6).
    ''' </summary>
    Public Shared Function PolarPoint(ByVal basepoint As Point3d, ByVal angle As Double, ByVal distance As Double) As Point3d
        Dim pt1 As New Point3d(basepoint.X + (distance * Math.Cos(angle)), basepoint.Y + (distance * Math.Sin(angle)), basepoint.Z)
        Return pt1
    End Function
    ''' <summary>
    ''' Returns the polyline bulge of an arc segment with that included angle, the tangent of a
    ''' quarter of it; pi gives 1, a half circle.
    ''' </summary>
    Public Shared Function Bulge(ByVal Angle As Double) As Double
        '--------------Angle en Radian---------
        Return Math.Tan(Angle / 4)
    End Function
    ''' <summary>
    ''' Gives the direction from pt1 to pt2 as an angle around the Z axis measured from the X axis;
    ''' pt2 = pt1 + (0,1,0) gives pi/2.
    ''' </summary>
    Public Shared Function AngleFromX(ByVal pt1 As Point3d, ByVal pt2 As Point3d) As Double
        Dim plan As New Plane(Point3d.Origin, Vector3d.ZAxis)
        Dim vect As Vector3d = pt2 - pt1
        Dim val As Double = vect.AngleOnPlane(plan)
        Return val
    End Function

    ''' <summary>
    ''' Both conversions return Object because no return type is declared; 180 degrees gives pi and
    ''' back.
    ''' </summary>
    Public Shared Function ConversionDegreRadian(ByVal angle As Double)
        Return angle * Math.PI / 180
    End Function
    Public Shared Function ConvertionRadianDegre(ByVal angle_Rad As Double)
        Return 180 * angle_Rad / Math.PI
    End Function
    'ici, ce code est un copier-coller de l'ordre "Ajuster angle texte". Il permet simplement de récupérer le point milieu du bord gauche d'un objet

    Public Shared Function Calcul_Pt_MilieuGauche(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_MilieuGauche As Double = Geometrie_Piece.MinPoint.X
        Dim y_MilieuGauche As Double = Geometrie_Piece.MinPoint.Y + ((Geometrie_Piece.MaxPoint.Y - Geometrie_Piece.MinPoint.Y) / 2)
        Return New Point3d(x_MilieuGauche, y_MilieuGauche, 0)
    End Function

    'la, la ça a été écris directement. C'est donc dangereux, il vaudrait peut-être mieux utiliser les fonctions suivante pour maintenir la cohérence entre les programmes
    Public Shared Function Calcul_Pt_Milieu(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_Milieu As Double = Geometrie_Piece.MinPoint.X + ((Geometrie_Piece.MaxPoint.X - Geometrie_Piece.MinPoint.X) / 2)
        Dim y_Milieu As Double = Geometrie_Piece.MinPoint.Y + ((Geometrie_Piece.MaxPoint.Y - Geometrie_Piece.MinPoint.Y) / 2)
        Return New Point3d(x_Milieu, y_Milieu, 0)
    End Function
    ''' <summary>
    ''' The corner and edge-midpoint helpers from here on follow one pattern: X and Y come from
    ''' MinPoint, MaxPoint or the value halfway between them, and Z is always 0 whatever the extents
    ''' hold.
    ''' </summary>
    Public Shared Function Calcul_Pt_HautGauche(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_HautGauche As Double = Geometrie_Piece.MinPoint.X
        Dim y_HautGauche As Double = Geometrie_Piece.MaxPoint.Y
        Return New Point3d(x_HautGauche, y_HautGauche, 0)
    End Function

    Public Shared Function Calcul_Pt_HautDroit(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_HautDroit As Double = Geometrie_Piece.MaxPoint.X
        Dim y_HautDroit As Double = Geometrie_Piece.MaxPoint.Y
        Return New Point3d(x_HautDroit, y_HautDroit, 0)
    End Function

    Public Shared Function Calcul_Pt_BasDroit(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_BasDroit As Double = Geometrie_Piece.MaxPoint.X
        Dim y_BasDroit As Double = Geometrie_Piece.MinPoint.Y
        Return New Point3d(x_BasDroit, y_BasDroit, 0)
    End Function
    
    Public Shared Function Calcul_Pt_BasGauche(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_BasGauche As Double = Geometrie_Piece.MinPoint.X
        Dim y_BasGauche As Double = Geometrie_Piece.MinPoint.Y
        Return New Point3d(x_BasGauche, y_BasGauche, 0)
    End Function
    Public Shared Function Calcul_Pt_MilDroit(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_Mildroit As Double = Geometrie_Piece.MaxPoint.X
        Dim y_Mildroit As Double = Geometrie_Piece.MinPoint.Y + ((Geometrie_Piece.MaxPoint.Y - Geometrie_Piece.MinPoint.Y) / 2)
        Return New Point3d(x_Mildroit, y_Mildroit, 0)
    End Function

    Public Shared Function Calcul_Pt_MilHaut(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_MilHaut As Double = Geometrie_Piece.MinPoint.X + ((Geometrie_Piece.MaxPoint.X - Geometrie_Piece.MinPoint.X) / 2)
        Dim y_MilHaut As Double = Geometrie_Piece.MaxPoint.Y
        Return New Point3d(x_MilHaut, y_MilHaut, 0)
    End Function
    Public Shared Function Calcul_Pt_MilBas(ByVal Geometrie_Piece As Extents3d) As Point3d
        Dim x_MilBas As Double = Geometrie_Piece.MinPoint.X + ((Geometrie_Piece.MaxPoint.X - Geometrie_Piece.MinPoint.X) / 2)
        Dim y_MilBas As Double = Geometrie_Piece.MinPoint.Y
        Return New Point3d(x_MilBas, y_MilBas, 0)
    End Function
    ''' <summary>
    ''' Grows a running minimum and maximum corner over every entity's GeometricExtents to get one
    ''' box enclosing them all. The minimums start at Double.MaxValue and the maximums at
    ''' Double.MinValue so the first entity replaces them; with an empty collection they stay at
    ''' those values.
    ''' </summary>
    Public Shared Function Calcul_Encombrement_Collection_Entity(ByVal Col_Obj As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection) As Extents3d
        Dim x_maxMax, y_maxMax, z_maxMax, x_minMin, y_minMin, z_minMin As Double

        x_minMin = Double.MaxValue
        y_minMin = Double.MaxValue
        z_minMin = Double.MaxValue

        x_maxMax = Double.MinValue
        y_maxMax = Double.MinValue
        z_maxMax = Double.MinValue

        For Each ele As Entity In Col_Obj
            Dim Encombre_Ele As Extents3d = ele.GeometricExtents
            If x_minMin > Encombre_Ele.MinPoint.X Then x_minMin = Encombre_Ele.MinPoint.X
            If y_minMin > Encombre_Ele.MinPoint.Y Then y_minMin = Encombre_Ele.MinPoint.Y
            If z_minMin > Encombre_Ele.MinPoint.Z Then z_minMin = Encombre_Ele.MinPoint.Z

            If x_maxMax < Encombre_Ele.MaxPoint.X Then x_maxMax = Encombre_Ele.MaxPoint.X
            If y_maxMax < Encombre_Ele.MaxPoint.Y Then y_maxMax = Encombre_Ele.MaxPoint.Y
            If z_maxMax < Encombre_Ele.MaxPoint.Z Then z_maxMax = Encombre_Ele.MaxPoint.Z
        Next

        Dim Pt_MIn As New Point3d(x_minMin, y_minMin, z_minMin)
        Dim Pt_Max As New Point3d(x_maxMax, y_maxMax, z_maxMax)
        Dim Res As New Extents3d(Pt_MIn, Pt_Max)
        Return Res
    End Function
End Class
