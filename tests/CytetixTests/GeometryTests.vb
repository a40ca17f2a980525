' The geometry library's jobs (Cytetix.Ces_Geometrie), run on the AutoCAD stand-in.
Imports Acad = Autodesk.AutoCAD.ApplicationServices
Imports Cytetix.Ces_Geometrie
Imports Trig = Cytetix.Ces_Geometrie.Ces_Trigonométrique

Public Class GeometryTests
    ''' <summary>
    ''' Points match when they are less than 1e-9 apart; the failure message shows both.
    ''' </summary>
    Private Shared Sub Eq(expected As Point3d, actual As Point3d)
        Assert.True(expected.DistanceTo(actual) < 0.000000001, $"expected {expected}, got {actual}")
    End Sub

    Private Shared Function P(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    ' What the action shows in alert boxes.
    Private Shared Function Alerts(action As Action) As String
        ' A new document is made the active one, and its editor output goes to a string writer, so
        ' the alerts raised by the action can be read back from it.
        Dim doc As New Acad.Document(New Database())
        Dim w As New IO.StringWriter()
        doc.Editor.Output = w
        Acad.Application.DocumentManager.MdiActiveDocument = doc
        action()
        Return w.ToString()
    End Function

    <Fact>
    Public Sub Arc3Points_RunsCounterclockwiseThroughThePoints_AndShrinksByDeltaRadius()
        ' All three points lie 5 from (2,1): p1 at 0 degrees, p2 at 90 and p3 at 270. Given in
        ' either order, the arc starts at p1 and runs counterclockwise through p2 to p3.
        Dim p1 = P(7, 1), p2 = P(2, 6), p3 = P(2, -4)
        For Each a In {Ces_Arc.Arc3Points(p1, p2, p3), Ces_Arc.Arc3Points(p3, p2, p1)}
            Eq(P(2, 1), a.Center) : Eq(p1, a.StartPoint) : Eq(p3, a.EndPoint)
        Next
        ' A delta radius of 0.5 turns the radius 5 into 4.5 and leaves the 270-degree sweep as it
        ' is.
        Dim s = Ces_Arc.Arc3Points(p1, p2, p3, 0.5)
        Assert.Equal(4.5, s.Radius, 9)
        Assert.Equal(3 * Math.PI / 2, s.TotalAngle, 9)
    End Sub

    <Fact>
    Public Sub MakeArc_TurnsCounterclockwiseFromStartToEndDirection()
        ' The centre is (1,1). The start direction is 45 degrees and the end direction 135, so the
        ' sweep is a quarter turn. The radius 3 is taken as given, not from the points' distance.
        Dim a = Ces_Arc.MakeArc(P(1, 1), P(2, 2), P(0, 2), 3)
        Assert.Equal(3, a.Radius)
        Assert.Equal(Math.PI / 4, a.StartAngle, 9)
        Assert.Equal(Math.PI / 2, a.TotalAngle, 9)
        ' A clockwise turn keeps the normal on +Z and gives the long arc.
        Assert.Equal(3 * Math.PI / 2, Ces_Arc.MakeArc(P(1, 1), P(0, 2), P(2, 2), 3).TotalAngle, 9)
    End Sub

    <Fact>
    Public Sub MakeArc_AlertsAndReturnsNothing_ForACentreInLineWithBothPoints()
        Dim a As Arc = New Arc()
        ' Both points lie in the same direction from the centre, so the arc would have no length.
        ' The variable starts as a new Arc so that the Null check proves that Nothing was
        ' returned.
        Assert.Contains("** Alert: Arc de longueur nulle", Alerts(Sub() a = Ces_Arc.MakeArc(P(0, 0), P(1, 0), P(3, 0), 1)))
        Assert.Null(a)
    End Sub

    <Fact>
    Public Sub GetFillet_GivesAnArcOfRadiusRTangentToBothLines_AndTrimsThem()
        ' The lines cross at the origin: l2 passes (0,0) a third of the way from (3,-4) to (-6,8).
        Dim l1 As New Line(P(10, 0), P(-5, 0)), l2 As New Line(P(3, -4), P(-6, 8))
        ' Worked case: the kept halves point along (1,0) and (0.6,-0.8), with cos 0.6, so tan of
        ' half the angle is 0.8 / 1.6 = 0.5. The tangent distance is 1 / 0.5 = 2, which puts the
        ' tangent points at (2,0) and (1.2,-1.6).
        Dim f = Ces_Fillet.Ces_GetFillet(l1, l2, 1)
        Assert.Equal(1, f.Radius)
        For Each l In {l1, l2}
            Assert.Equal(1, f.Center.DistanceTo(Trig.Per_Lg_Point(l, f.Center)), 9)
        Next
        ' Each line keeps the part toward its start, from the tangent point on.
        Eq(P(2, 0), l1.StartPoint) : Eq(P(10, 0), l1.EndPoint)
        Eq(P(1.2, -1.6), l2.StartPoint) : Eq(P(3, -4), l2.EndPoint)
        Eq(l1.StartPoint, f.StartPoint) : Eq(l2.StartPoint, f.EndPoint)
        ' The sweep is pi less the angle atan2(4,3) between the two kept halves.
        Assert.Equal(Math.PI - Math.Atan2(4, 3), f.TotalAngle, 9)
    End Sub

    ''' <summary>
    ''' In the second case, radius 2 at a right angle needs 2 along each line, but the vertical line
    ''' is only 1 long.
    ''' </summary>
    <Theory>
    <InlineData(0, 5, 10, 5, "Lines are colinear or does not intersects")>
    <InlineData(0, 0, 0, 1, "eInvalidInput")>
    Public Sub GetFillet_AlertsAndReturnsNothing_ForParallelOrTooShortLines(x1 As Double, y1 As Double, x2 As Double, y2 As Double, alert As String)
        Dim f As Arc = New Arc()
        Assert.Contains("** Alert: " & alert, Alerts(Sub() f = Ces_Fillet.Ces_GetFillet(New Line(P(0, 0), P(10, 0)), New Line(P(x1, y1), P(x2, y2)), 2)))
        Assert.Null(f)
    End Sub

    <Fact>
    Public Sub IsLeft_IsTrueOnlyOnTheCounterclockwiseSide()
        ' True only for a third point counterclockwise of the direction from the first point to
        ' the second; a point on that line is false.
        Assert.True(Ces_Fillet.isLeft(P(0, 0), P(1, 0), P(1, 1)))
        Assert.False(Ces_Fillet.isLeft(P(0, 0), P(1, 0), P(1, -1)))
        Assert.False(Ces_Fillet.isLeft(P(0, 0), P(1, 0), P(2, 0)))
    End Sub

    <Fact>
    Public Sub IsPointOnCurve_NotOffByCesTolerance_NorBeyondTheEnd()
        ' Quarter arc of radius 5 from 0 to 90 degrees. A point moved off it by exactly the
        ' tolerance already fails, and (0,-5) fails because it lies on the circle but outside the
        ' sweep.
        Dim a As New Arc(P(0, 0), 5, 0, Math.PI / 2)
        Assert.True(Ces_Curve.IsPointOnCurve(a, P(3, 4)))
        Assert.False(Ces_Curve.IsPointOnCurve(a, P(3, 4 + Ces_Tolérence.EqualPoint)))
        Assert.False(Ces_Curve.IsPointOnCurve(a, P(0, -5)))
    End Sub

    <Fact>
    Public Sub ConvertPoly_ReplacesAPolyline2dUnderItsId_AndHandsBackAPolyline()
        Dim db As New Database()
        ' Two vertices 10 apart, each with bulge 1, closed: two half circles of radius 5, 5 pi
        ' each.
        Dim old As New Polyline2d With {.Closed = True}
        old.Vertices.Add(New KeyValuePair(Of Point3d, Double)(P(0, 0), 1))
        old.Vertices.Add(New KeyValuePair(Of Point3d, Double)(P(10, 0), 1))
        Using tr = db.TransactionManager.StartTransaction()
            ' The polyline is appended inside an open transaction before the conversion, which
            ' replaces it under the same ObjectId.
            Dim id = CType(tr.GetObject(db.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), BlockTableRecord).AppendEntity(old)
            Dim pl = Ces_Polyline.ConvertPoly(old)
            Assert.Equal(id, pl.ObjectId)
            Assert.Same(pl, db.ModelSpaceEntities.Single())
            Assert.Equal(10 * Math.PI, pl.Length, 9) ' two half circles
            ' A Polyline is handed back as the same instance.
            Assert.Same(pl, Ces_Polyline.ConvertPoly(pl))
        End Using
    End Sub

    <Fact>
    Public Sub Trigonometrique_ProjectionPolarPointBulgeAndAngle()
        Dim diagonal As New Line(P(0, 0), P(10, 10))
        ' Projections go onto the unbounded line: (30,10) lands at (20,20), past the segment's end
        ' at (10,10).
        Eq(P(5, 5), Trig.Per_Lg_Point(diagonal, P(0, 10)))
        Eq(P(20, 20), Trig.Per_Lg_Point(diagonal, P(30, 10)))
        Eq(P(1, 3), Trig.PolarPoint(P(1, 1), Math.PI / 2, 2))
        ' Bulge is tan of a quarter of the included angle, so pi gives tan(pi/4) = 1 and a
        ' negative angle gives a negative bulge.
        Assert.Equal(1, Trig.Bulge(Math.PI), 12)
        Assert.Equal(-Math.Tan(Math.PI / 8), Trig.Bulge(-Math.PI / 2), 12)
        ' Straight down from (1,1) gives 3pi/2, not -pi/2.
        Assert.Equal(3 * Math.PI / 2, Trig.AngleFromX(P(1, 1), P(1, 0)), 12)
    End Sub

    <Fact>
    Public Sub CalculPt_GiveTheBoxCornersAndMidpoints()
        Dim e As New Extents3d(New Point3d(1, 2, 3), New Point3d(5, 8, 3))
        ' The box runs from (1,2) to (5,8), so its middles are X 3 and Y 5. The results lie at Z 0
        ' even though the box is at Z 3.
        Assert.Equal({P(1, 5), P(3, 5), P(1, 8), P(5, 8), P(5, 2), P(1, 2), P(5, 5), P(3, 8), P(3, 2)},
                     {Trig.Calcul_Pt_MilieuGauche(e), Trig.Calcul_Pt_Milieu(e), Trig.Calcul_Pt_HautGauche(e),
                      Trig.Calcul_Pt_HautDroit(e), Trig.Calcul_Pt_BasDroit(e), Trig.Calcul_Pt_BasGauche(e),
                      Trig.Calcul_Pt_MilDroit(e), Trig.Calcul_Pt_MilHaut(e), Trig.Calcul_Pt_MilBas(e)})
    End Sub

    <Fact>
    Public Sub CalculEncombrement_ReachesTheTopOfAnArc_NotJustItsEnds()
        Dim col As New DBObjectCollection()
        col.Add(New Line(P(0, 0), P(1, -1)))
        ' The arc's ends at 45 and 135 degrees are (5 +/- sqrt 2, sqrt 2), but at 90 degrees it
        ' reaches (5,2), so the top of the box is 2. The line gives the minimum (0,-1).
        col.Add(New Arc(P(5, 0), 2, Math.PI / 4, 3 * Math.PI / 4))
        Dim box = Trig.Calcul_Encombrement_Collection_Entity(col)
        Eq(P(0, -1), box.MinPoint)
        Eq(P(5 + Math.Sqrt(2), 2), box.MaxPoint)
    End Sub
End Class
