Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Class Ces_Arc
    ''' <summary>
    ''' Create an Arc from 3 Points
    ''' </summary>
    Public Shared Function Arc3Points(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal P3 As Point3d) As Arc
        Return Arc3Points(P1, P2, P3, 0)
    End Function
    ''' <param name="DeltaRadius">Décalage du Rayon</param>
    Public Shared Function Arc3Points(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal P3 As Point3d, ByVal DeltaRadius As Double) As Arc
        Dim cercle As CircularArc3d
        Dim angle_normale As Double


        ' A clockwise turn from P1 through P2 to P3 gives a downward normal; reversing the points
        ' keeps it on +Z, as the Arc below assumes.
        If P1.GetVectorTo(P2).CrossProduct(P2.GetVectorTo(P3)).Z < 0 Then
            cercle = New CircularArc3d(P3, P2, P1)
        Else
            cercle = New CircularArc3d(P1, P2, P3)
        End If
        ' CircularArc3d angles start from its reference vector, Arc angles from the plane X axis;
        ' this offset converts them.
        angle_normale = cercle.ReferenceVector.AngleOnPlane(New Plane(cercle.Center, cercle.Normal))

        ' Positive DeltaRadius shrinks the arc: radius 5 with 0.5 gives 4.5.
        Return New Arc(cercle.Center, cercle.Radius - DeltaRadius, cercle.StartAngle + angle_normale, cercle.EndAngle + angle_normale)
    End Function
    ''' <summary>
    ''' Créer un arc à partir du Centre et de 3 points
    ''' </summary>
    ''' <example>
    ''' ' Créer un arc au dessus de l'origine avec un angle de 30 à 150 degrés
    ''' Dim Ptci As Point3d = o3d.Ces_OUCS.ToOUCS(New Point3d(0, 0, 0))
    ''' Or_arc = Ces_Arc.MakeArc(o3d.Ces_OUCS.ToOUCS(New Point3d(0, 0, 0)), o3d.Ces_OUCS.VecteurToOUCS(New Point3d(Math.Cos(30 * Math.PI / 180), Math.Sin(30 * Math.PI / 180), 0)), o3d.Ces_OUCS.VecteurToOUCS(New Point3d(Math.Cos(150 * Math.PI / 180), Math.Sin(150 * Math.PI / 180), 0)), 2)
    ''' </example>
    Public Shared Function MakeArc(ByVal center As Point3d, ByVal startPoint As Point3d, ByVal endPoint As Point3d, ByVal radius As Double) As Arc

        ' Generate a plane normal to the vector started at center
        ' and traveling through startPoint.
        ' First generate the vectors.
        Dim norm As Vector3d = Vector3d.ZAxis
        Dim startVec As Vector3d = startPoint - center
        Dim endVec As Vector3d = endPoint - center

        Dim startAngle As Double
        Dim endAngle As Double

        ' Checks the center, start point, and end point for a straight line.
        If startVec.IsCodirectionalTo(endVec) Then
            Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("Arc de longueur nulle")
            Return Nothing
        End If

        ' Calculate the start and end angles relative to the X axis.
        ' Check for vector anomaly in Z values.
        If startVec.IsParallelTo(endVec) Then
            If startVec.Z = endVec.Z Then
                startAngle = Vector3d.XAxis.GetAngleTo(startVec, Vector3d.ZAxis)
                endAngle = Vector3d.XAxis.GetAngleTo(endVec, Vector3d.ZAxis)
            Else
                Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("Plan de construction indéterminé")
                Return Nothing
            End If
        Else
            norm = startVec.CrossProduct(endVec).GetNormal
            ' With norm on +Z, a counterclockwise turn seen from above gives the short arc, a
            ' clockwise one the long arc.
            If (norm.Z < 0) Then
                norm = norm.Negate
            End If

            ' Calculate the start and end angles relative to the X axis.
            Dim xAxisOnPlane As Vector3d = Vector3d.XAxis.TransformBy(Matrix3d.PlaneToWorld(New Plane(Point3d.Origin, norm)))
            startAngle = xAxisOnPlane.GetAngleTo(startVec, norm)
            endAngle = xAxisOnPlane.GetAngleTo(endVec, norm)
        End If
        ' startPoint and endPoint give directions only, so they need not lie on the arc.
        Dim retArc As New Arc(center, norm, radius, startAngle, endAngle)

        Return retArc
    End Function
End Class
