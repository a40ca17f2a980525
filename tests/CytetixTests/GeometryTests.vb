' The geometry library's jobs (Cytetix.Ces_Geometrie) and the curve rules the plug-in leans on, run on the AutoCAD stand-in.
Imports Acad = Autodesk.AutoCAD.ApplicationServices
Imports Cytetix.Ces_Geometrie
Imports Trig = Cytetix.Ces_Geometrie.Ces_Trigonométrique

Public Class GeometryTests
    Private Shared Sub Eq(expected As Point3d, actual As Point3d)
        Assert.True(expected.DistanceTo(actual) < 0.000000001, $"expected {expected}, got {actual}")
    End Sub

    Private Shared Function P(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    ' Vertices as x, y, bulge triples.
    Private Shared Function Pl(closed As Boolean, ParamArray xyb As Double()) As Polyline
        Dim r As New Polyline With {.Closed = closed}
        For i = 0 To xyb.Length - 1 Step 3
            r.AddVertexAt(r.NumberOfVertices, New Point2d(xyb(i), xyb(i + 1)), xyb(i + 2), 0, 0)
        Next
        Return r
    End Function

    ' What the action shows in alert boxes.
    Private Shared Function Alerts(action As Action) As String
        Dim doc As New Acad.Document(New Database())
        Dim w As New IO.StringWriter()
        doc.Editor.Output = w
        Acad.Application.DocumentManager.MdiActiveDocument = doc
        action()
        Return w.ToString()
    End Function

    <Fact>
    Public Sub Arc3Points_RunsCounterclockwiseThroughThePoints_AndShrinksByDeltaRadius()
        Dim p1 = P(7, 1), p2 = P(2, 6), p3 = P(2, -4)
        For Each a In {Ces_Arc.Arc3Points(p1, p2, p3), Ces_Arc.Arc3Points(p3, p2, p1)}
            Eq(P(2, 1), a.Center) : Eq(p1, a.StartPoint) : Eq(p3, a.EndPoint)
        Next
        Dim s = Ces_Arc.Arc3Points(p1, p2, p3, 0.5)
        Assert.Equal(4.5, s.Radius, 9)
        Assert.Equal(3 * Math.PI / 2, s.TotalAngle, 9)
    End Sub

    <Fact>
    Public Sub MakeArc_TurnsCounterclockwiseFromStartToEndDirection()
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
        Assert.Contains("** Alert: Arc de longueur nulle", Alerts(Sub() a = Ces_Arc.MakeArc(P(0, 0), P(1, 0), P(3, 0), 1)))
        Assert.Null(a)
    End Sub

    <Fact>
    Public Sub GetFillet_GivesAnArcOfRadiusRTangentToBothLines_AndTrimsThem()
        Dim l1 As New Line(P(10, 0), P(-5, 0)), l2 As New Line(P(3, -4), P(-6, 8))
        Dim f = Ces_Fillet.Ces_GetFillet(l1, l2, 1)
        Assert.Equal(1, f.Radius)
        For Each l In {l1, l2}
            Assert.Equal(1, f.Center.DistanceTo(Trig.Per_Lg_Point(l, f.Center)), 9)
        Next
        ' Each line keeps the part toward its start, from the tangent point on.
        Eq(P(2, 0), l1.StartPoint) : Eq(P(10, 0), l1.EndPoint)
        Eq(P(1.2, -1.6), l2.StartPoint) : Eq(P(3, -4), l2.EndPoint)
        Eq(l1.StartPoint, f.StartPoint) : Eq(l2.StartPoint, f.EndPoint)
        Assert.Equal(Math.PI - Math.Atan2(4, 3), f.TotalAngle, 9)
    End Sub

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
        Assert.True(Ces_Fillet.isLeft(P(0, 0), P(1, 0), P(1, 1)))
        Assert.False(Ces_Fillet.isLeft(P(0, 0), P(1, 0), P(1, -1)))
        Assert.False(Ces_Fillet.isLeft(P(0, 0), P(1, 0), P(2, 0)))
    End Sub

    <Fact>
    Public Sub IsPointOnCurve_NotOffByCesTolerance_NorBeyondTheEnd()
        Dim a As New Arc(P(0, 0), 5, 0, Math.PI / 2)
        Assert.True(Ces_Curve.IsPointOnCurve(a, P(3, 4)))
        Assert.False(Ces_Curve.IsPointOnCurve(a, P(3, 4 + Ces_Tolérence.EqualPoint)))
        Assert.False(Ces_Curve.IsPointOnCurve(a, P(0, -5)))
    End Sub

    <Fact>
    Public Sub ConvertPoly_ReplacesAPolyline2dUnderItsId_AndHandsBackAPolyline()
        Dim db As New Database()
        Dim old As New Polyline2d With {.Closed = True}
        old.Vertices.Add(New KeyValuePair(Of Point3d, Double)(P(0, 0), 1))
        old.Vertices.Add(New KeyValuePair(Of Point3d, Double)(P(10, 0), 1))
        Using tr = db.TransactionManager.StartTransaction()
            Dim id = CType(tr.GetObject(db.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), BlockTableRecord).AppendEntity(old)
            Dim pl = Ces_Polyline.ConvertPoly(old)
            Assert.Equal(id, pl.ObjectId)
            Assert.Same(pl, db.ModelSpaceEntities.Single())
            Assert.Equal(10 * Math.PI, pl.Length, 9) ' two half circles
            Assert.Same(pl, Ces_Polyline.ConvertPoly(pl))
        End Using
    End Sub

    <Fact>
    Public Sub Trigonometrique_ProjectionPolarPointBulgeAndAngle()
        Dim diagonal As New Line(P(0, 0), P(10, 10))
        Eq(P(5, 5), Trig.Per_Lg_Point(diagonal, P(0, 10)))
        Eq(P(20, 20), Trig.Per_Lg_Point(diagonal, P(30, 10)))
        Eq(P(1, 3), Trig.PolarPoint(P(1, 1), Math.PI / 2, 2))
        Assert.Equal(1, Trig.Bulge(Math.PI), 12)
        Assert.Equal(-Math.Tan(Math.PI / 8), Trig.Bulge(-Math.PI / 2), 12)
        Assert.Equal(3 * Math.PI / 2, Trig.AngleFromX(P(1, 1), P(1, 0)), 12)
    End Sub

    <Fact>
    Public Sub CalculPt_GiveTheBoxCornersAndMidpoints()
        Dim e As New Extents3d(New Point3d(1, 2, 3), New Point3d(5, 8, 3))
        Assert.Equal({P(1, 5), P(3, 5), P(1, 8), P(5, 8), P(5, 2), P(1, 2), P(5, 5), P(3, 8), P(3, 2)},
                     {Trig.Calcul_Pt_MilieuGauche(e), Trig.Calcul_Pt_Milieu(e), Trig.Calcul_Pt_HautGauche(e),
                      Trig.Calcul_Pt_HautDroit(e), Trig.Calcul_Pt_BasDroit(e), Trig.Calcul_Pt_BasGauche(e),
                      Trig.Calcul_Pt_MilDroit(e), Trig.Calcul_Pt_MilHaut(e), Trig.Calcul_Pt_MilBas(e)})
    End Sub

    <Fact>
    Public Sub CalculEncombrement_ReachesTheTopOfAnArc_NotJustItsEnds()
        Dim col As New DBObjectCollection()
        col.Add(New Line(P(0, 0), P(1, -1)))
        col.Add(New Arc(P(5, 0), 2, Math.PI / 4, 3 * Math.PI / 4))
        Dim box = Trig.Calcul_Encombrement_Collection_Entity(col)
        Eq(P(0, -1), box.MinPoint)
        Eq(P(5 + Math.Sqrt(2), 2), box.MaxPoint)
    End Sub

    ' Line: left of its direction; Arc: radius + d; Polyline: right of its direction (a clockwise
    ' plate shrinks, its clockwise arc too; a counterclockwise one grows).
    <Fact>
    Public Sub Offsets_TakeTheSideEachCurveKindUses()
        Dim l As New Line(P(0, 0), P(10, 0))
        Eq(P(0, 2), CType(l.GetOffsetCurves(2)(0), Line).StartPoint)
        Eq(P(10, -2), CType(l.GetOffsetCurves(-2)(0), Line).EndPoint)
        Dim a As New Arc(P(0, 0), New Vector3d(0, 0, -1), 5, 0, 1)
        Assert.Equal(7, CType(a.GetOffsetCurves(2)(0), Arc).Radius)
        Assert.Equal(0, a.GetOffsetCurves(-5).Count)
        Dim cw = CType(Pl(True, 0, 0, 0, 0, 10, 0, 10, 10, 0, 10, 0, -1).GetOffsetCurves(1)(0), Entity).GeometricExtents
        Eq(P(1, -4), cw.MinPoint) : Eq(P(9, 9), cw.MaxPoint)
        Dim ccw = CType(Pl(True, 0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0).GetOffsetCurves(1)(0), Entity).GeometricExtents
        Eq(P(-1, -1), ccw.MinPoint) : Eq(P(11, 11), ccw.MaxPoint)
    End Sub

    ' As Calcul_Smp_Ext and Calcul_Smp_Pl: legs Smp3-Smp1-Smp2-Smp4 filleted at R + Ep = 8, joined
    ' onto the first leg, then offset by -Ep = -3 toward the bend centres.
    <Fact>
    Public Sub BracketOutline_FilletedJoinedAndOffsetByMinusEp_HasInnerBends()
        Dim s3 = P(0, 0), s4 = P(20, 0)
        Dim a As New Line(s3, P(0, 10)), b As New Line(P(0, 10), P(20, 10)), c As New Line(P(20, 10), s4)
        Dim f1 = Ces_Fillet.Ces_GetFillet(a, b, 8), f2 = Ces_Fillet.Ces_GetFillet(b, c, 8)
        Dim ext = Pl(False, a.StartPoint.X, a.StartPoint.Y, 0, a.EndPoint.X, a.EndPoint.Y, 0)
        ext.JoinEntities({f1, b, f2, c})
        Eq(s4, ext.StartPoint) : Eq(s3, ext.EndPoint) ' pieces meeting its start are put before it
        Assert.Equal(8 + 8 * Math.PI, ext.Length, 9)
        Dim int As Polyline = ext.GetOffsetCurves(-3)(0)
        Eq(P(17, 0), int.StartPoint) : Eq(P(3, 0), int.EndPoint)
        Assert.Equal(8 + 5 * Math.PI, int.Length, 9)
        Dim pieces As New DBObjectCollection()
        int.Explode(pieces)
        Dim bends = pieces.OfType(Of Arc)().ToList()
        Assert.All(bends, Sub(r) Assert.Equal(5, r.Radius, 9))
        Eq(f2.Center, bends(0).Center) : Eq(f1.Center, bends(1).Center)
    End Sub

    <Fact>
    Public Sub IntersectWith_ExtendsOnlyTheOperandsAsked_AndAppendsEachPointOnce()
        Dim cut = Function(x As Curve, y As Entity, m As Intersect)
                      Dim found As New Point3dCollection({P(99, 99)})
                      x.IntersectWith(y, m, found, IntPtr.Zero, IntPtr.Zero)
                      Return found.Cast(Of Point3d)().Skip(1).ToList()
                  End Function
        Dim l1 As New Line(P(0, 0), P(4, 0)), l2 As New Line(P(6, -1), P(6, 5))
        Assert.Empty(cut(l1, l2, Intersect.OnBothOperands))
        Assert.Empty(cut(l1, l2, Intersect.ExtendArgument))
        Eq(P(6, 0), cut(l1, l2, Intersect.ExtendThis).Single())
        Eq(P(6, 0), cut(l2, l1, Intersect.ExtendBoth).Single())
        Assert.Empty(cut(l1, New Line(P(0, 1), P(4, 1)), Intersect.ExtendBoth))
        ' Through two corners of a closed outline: each corner once.
        Assert.Equal({P(0, 0), P(10, 10)}, cut(New Line(P(-2, -2), P(-1, -1)), Pl(True, 0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0), Intersect.ExtendThis))
        Dim quarter As New Arc(P(0, 0), 5, 0, Math.PI / 2), chord As New Line(P(-10, -3), P(10, -3))
        Assert.Equal(2, cut(quarter, chord, Intersect.ExtendThis).Count) ' the arc's circle
        Eq(P(5, 0), cut(New Circle(P(0, 0), Vector3d.ZAxis, 5), New Line(P(5, 1), P(5, 2)), Intersect.ExtendArgument).Single())
        ' An open polyline extends its first segment backwards and its last forwards.
        Dim walk = Pl(False, 0, 0, 0, 10, 0, 0, 10, 10, 0)
        Eq(P(-5, 0), cut(walk, New Line(P(-5, -1), P(-5, 1)), Intersect.ExtendThis).Single())
        Eq(P(10, 15), cut(walk, New Line(P(9, 15), P(11, 15)), Intersect.ExtendThis).Single())
        Eq(P(-5, 0), walk.GetClosestPointTo(P(-5, 3), True))
    End Sub

    ' As FctPartOffCurve: pieces end exactly on the points; reversed and rejoined, they trace the outline backwards.
    <Fact>
    Public Sub SplitCurves_EndOnThePointsInCurveOrder_AndJoinPutsThemBack()
        Dim outline = Pl(False, 0, 0, 0, 10, 0, 1, 10, 10, 0, 0, 10, 0)
        Dim p1 = P(5, 0.0000001), p2 = P(15, 5)
        Dim parts = outline.GetSplitCurves(New Point3dCollection({p2, p1})).Cast(Of Polyline)().ToList()
        Assert.True(parts(1).StartPoint = p1 AndAlso parts(1).EndPoint = p2)
        Assert.Equal(5 + 2.5 * Math.PI, parts(1).Length, 6)
        Dim mid = parts(1).GetPointAtDist(6)
        parts(1).ReverseCurve()
        Eq(mid, parts(1).GetPointAtDist(parts(1).Length - 6))
        parts(1).JoinEntities({parts(2), parts(0)})
        Assert.Equal(6, parts(1).NumberOfVertices) ' the two cut points stay as vertices
        Eq(P(0, 10), parts(1).StartPoint)
        For Each d In {12.0, 20.0}
            Assert.True(outline.GetPointAtDist(d).DistanceTo(parts(1).GetPointAtDist(outline.Length - d)) < 0.000001)
        Next
        Assert.Throws(Of Autodesk.AutoCAD.Runtime.Exception)(Sub() parts(1).JoinEntities({New Line(P(50, 50), P(60, 60))}))
        ' A closed outline split at two points: two pieces, the second running on past its first vertex.
        Dim square = Pl(True, 0, 0, 0, 10, 0, 0, 10, 10, 0, 0, 10, 0).GetSplitCurves(New Point3dCollection({P(10, 5), P(5, 0)}))
        Assert.Equal({10.0, 30.0}, square.Cast(Of Polyline)().Select(Function(s) Math.Round(s.Length, 9)))
        Eq(P(5, 0), CType(square(1), Curve).EndPoint)
    End Sub
End Class
