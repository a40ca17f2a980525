' Stand-in for AutoCAD's curve operations (part of the AutoCAD stand-in, Autodesk.AutoCAD.DatabaseServices):
' intersections, closest points, distances and parameters, offsets, explode, split, join and extents.
' Every curve is read as a list of line and arc pieces in world coordinates (Seg); the algorithms work on those.
Namespace Autodesk.AutoCAD.DatabaseServices

    ' One piece of a curve: the line P0-P1, or the arc of centre C and radius R in the plane (U, V) of
    ' normal N, from angle A0 through the signed sweep Sw (P0, P1 its ends). t runs 0..1 along it.
    ' Ext0 and Ext1 extend it before its start and past its end; an extended arc is its whole circle.
    Friend Class Seg
        Public Const Eps As Double = 0.000001
        Public IsArc, Ext0, Ext1 As Boolean
        Public P0, P1, C As Point3d
        Public U, V, N As Vector3d
        Public R, A0, Sw As Double

        Public Shared Function Ln(a As Point3d, b As Point3d) As Seg
            Return New Seg With {.P0 = a, .P1 = b}
        End Function

        Public Shared Function Ar(c As Point3d, n As Vector3d, r As Double, a0 As Double, sw As Double) As Seg
            Dim cs = Matrix3d.PlaneToWorld(New Plane(c, n)).CoordinateSystem3d
            Dim s As New Seg With {.IsArc = True, .C = c, .N = n.GetNormal(), .U = cs.Xaxis, .V = cs.Yaxis, .R = r, .A0 = a0, .Sw = sw}
            s.P0 = s.Ang(a0) : s.P1 = s.Ang(a0 + sw)
            Return s
        End Function

        ' A polyline segment from a to b whose bulge is counterclockwise about n when positive.
        Public Shared Function Bulged(a As Point3d, b As Point3d, bulge As Double, n As Vector3d) As Seg
            Dim chord = a.DistanceTo(b)
            If bulge = 0 OrElse chord = 0 Then Return Ln(a, b)
            Dim sw = 4 * Math.Atan(bulge)
            Dim c = a + (b - a) / 2 + n.CrossProduct(b - a).GetNormal() * (chord / 2 / Math.Tan(sw / 2))
            Dim s = Ar(c, n, chord / 2 / Math.Sin(Math.Abs(sw) / 2), 0, sw)
            s.A0 = s.AngleOf(a) : s.P0 = a : s.P1 = b
            Return s
        End Function

        Public Function Ang(a As Double) As Point3d
            Return C + U * (R * Math.Cos(a)) + V * (R * Math.Sin(a))
        End Function

        Public Function At(t As Double) As Point3d
            If t = 0 Then Return P0
            If t = 1 Then Return P1
            Return If(IsArc, Ang(A0 + Sw * t), P0 + (P1 - P0) * t)
        End Function

        Public ReadOnly Property Length As Double
            Get
                Return If(IsArc, R * Math.Abs(Sw), P0.DistanceTo(P1))
            End Get
        End Property

        Public Function AngleOf(p As Point3d) As Double
            Dim w = p - C
            Return Math.Atan2(w.DotProduct(V), w.DotProduct(U))
        End Function

        ' The t of an angle, in [0, 2pi/|Sw|).
        Public Function FractionOf(angle As Double) As Double
            Return Arc.Normalize((angle - A0) * Math.Sign(Sw)) / Math.Abs(Sw)
        End Function

        ' The t of the point nearest p on the unbounded primitive; for an arc the t of p's angle
        ' nearest [0, 1] (negative before the start).
        Public Function Project(p As Point3d) As Double
            If Not IsArc Then
                Dim d = P1 - P0, dd = d.DotProduct(d)
                Return If(dd = 0, 0, (p - P0).DotProduct(d) / dd)
            End If
            Dim turn = 2 * Math.PI / Math.Abs(Sw), f = FractionOf(AngleOf(p))
            Return If(f > 1 AndAlso f - 1 > turn - f, f - turn, f)
        End Function

        Public Function Clamp(t As Double) As Double
            If IsArc AndAlso (Ext0 OrElse Ext1) Then Return t
            If t < 0 AndAlso Not Ext0 Then Return 0
            If t > 1 AndAlso Not Ext1 Then Return 1
            Return t
        End Function

        Public Function Nearest(p As Point3d) As Double
            Return Clamp(Project(p))
        End Function

        Public Function Holds(p As Point3d) As Boolean
            Return At(Nearest(p)).DistanceTo(p) <= Eps
        End Function

        ' Where the unbounded primitives cross (lines infinite, arcs whole circles); tangent: one point,
        ' parallel or concentric: none.
        Public Shared Function Cross(a As Seg, b As Seg) As List(Of Point3d)
            If a.IsArc AndAlso Not b.IsArc Then Return Cross(b, a)
            If Not a.IsArc AndAlso b.IsArc Then Return LineCircle(a.P0, a.P1 - a.P0, b)
            Dim res As New List(Of Point3d)
            If Not a.IsArc Then
                Dim d = a.P1 - a.P0, e = b.P1 - b.P0, n = d.CrossProduct(e), w = b.P0 - a.P0
                If n.Length <= 0.000000001 * d.Length * e.Length Then Return res
                Dim p = a.P0 + d * (w.CrossProduct(e).DotProduct(n) / n.DotProduct(n))
                If p.DistanceTo(b.P0 + e * (w.CrossProduct(d).DotProduct(n) / n.DotProduct(n))) <= Eps Then res.Add(p)
                Return res
            End If
            If a.N.CrossProduct(b.N).Length > 0.000000001 Then ' planes crossing along a line
                Dim dir = a.N.CrossProduct(b.N), d1 = a.N.DotProduct(a.C.GetAsVector()), d2 = b.N.DotProduct(b.C.GetAsVector())
                Dim p = Point3d.Origin + (b.N * d1 - a.N * d2).CrossProduct(dir) / dir.DotProduct(dir)
                Return LineCircle(p, dir, a).Where(Function(q) Math.Abs(q.DistanceTo(b.C) - b.R) <= Eps).ToList()
            End If
            Dim v = b.C - a.C, dc = v.Length
            If Math.Abs(v.DotProduct(a.N)) > Eps OrElse dc <= Eps OrElse dc > a.R + b.R + Eps OrElse dc < Math.Abs(a.R - b.R) - Eps Then Return res
            Dim x = (dc * dc + a.R * a.R - b.R * b.R) / (2 * dc), h2 = a.R * a.R - x * x
            Dim m = a.C + v * (x / dc)
            If h2 <= 2 * Eps * Math.Max(a.R, b.R) Then res.Add(m) : Return res
            Dim h = a.N.CrossProduct(v).GetNormal() * Math.Sqrt(h2)
            res.Add(m + h) : res.Add(m - h)
            Return res
        End Function

        ' The line through p along d meets the circle of c.
        Private Shared Function LineCircle(p As Point3d, d As Vector3d, c As Seg) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            If d.Length = 0 Then Return res
            d = d.GetNormal()
            Dim dn = d.DotProduct(c.N)
            If Math.Abs(dn) > 0.000000001 Then ' crosses the circle's plane once
                Dim x = p + d * ((c.C - p).DotProduct(c.N) / dn)
                If Math.Abs(x.DistanceTo(c.C) - c.R) <= Eps Then res.Add(x)
                Return res
            End If
            If Math.Abs((p - c.C).DotProduct(c.N)) > Eps Then Return res
            Dim foot = p + d * (c.C - p).DotProduct(d), h = foot.DistanceTo(c.C)
            If h > c.R + Eps Then Return res
            If h >= c.R - Eps Then res.Add(foot) : Return res
            Dim k = d * Math.Sqrt(c.R * c.R - h * h)
            res.Add(foot - k) : res.Add(foot + k)
            Return res
        End Function
    End Class

    Partial Public MustInherit Class Curve
        Friend Const TwoPi As Double = 2 * Math.PI

        Private ReadOnly Property IsClosed As Boolean
            Get
                Return TypeOf Me Is Circle OrElse (TypeOf Me Is Polyline AndAlso CType(Me, Polyline).Closed) OrElse
                       (TypeOf Me Is Polyline2d AndAlso CType(Me, Polyline2d).Closed)
            End Get
        End Property

        ' The curve as pieces in drawing order; extend extends an open curve's first and last pieces.
        Friend Function Segs(Optional extend As Boolean = False) As List(Of Seg)
            Dim s As New List(Of Seg)
            If TypeOf Me Is Line Then
                s.Add(Seg.Ln(StartPoint, EndPoint))
            ElseIf TypeOf Me Is Arc Then
                Dim a = CType(Me, Arc), g = Seg.Ar(a.Center, a.Normal, a.Radius, a.StartAngle, a.TotalAngle)
                g.P0 = a.StartPoint : g.P1 = a.EndPoint
                s.Add(g)
            ElseIf TypeOf Me Is Circle Then
                Dim c = CType(Me, Circle)
                s.Add(Seg.Ar(c.Center, c.Normal, c.Radius, 0, TwoPi))
            ElseIf TypeOf Me Is Polyline Then
                Dim p = CType(Me, Polyline)
                For i = 0 To p.NumberOfSegments - 1
                    s.Add(Seg.Bulged(p.GetPoint3dAt(i), p.GetPoint3dAt((i + 1) Mod p.NumberOfVertices), p.GetBulgeAt(i), p.Normal))
                Next
            ElseIf TypeOf Me Is Polyline2d Then
                Dim p = CType(Me, Polyline2d), n = p.Vertices.Count
                For i = 0 To If(p.Closed, n - 1, n - 2)
                    s.Add(Seg.Bulged(p.Vertices(i).Key, p.Vertices((i + 1) Mod n).Key, p.Vertices(i).Value, Vector3d.ZAxis))
                Next
            Else
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End If
            If extend AndAlso Not IsClosed AndAlso s.Count > 0 Then s(0).Ext0 = True : s(s.Count - 1).Ext1 = True
            Return s
        End Function

        ' The t on piece i of the curve's point nearest p.
        Private Shared Function NearestOn(s As List(Of Seg), p As Point3d, ByRef i As Integer) As Double
            If s.Count = 0 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            Dim best = Double.MaxValue, bestT = 0.0
            For k = 0 To s.Count - 1
                Dim t = s(k).Nearest(p), d = s(k).At(t).DistanceTo(p)
                If d < best - 0.000000000001 Then best = d : bestT = t : i = k
            Next
            Return bestT
        End Function

        Private Shared Function DistAt(s As List(Of Seg), i As Integer, t As Double) As Double
            Return s.Take(i).Sum(Function(g) g.Length) + t * s(i).Length
        End Function

        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            Dim other = TryCast(entityPointer, Curve)
            If other Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            Dim a = Segs((intersectType And Intersect.ExtendThis) <> 0), b = other.Segs((intersectType And Intersect.ExtendArgument) <> 0)
            Dim found As New List(Of KeyValuePair(Of Double, Point3d)) ' keyed by place along this curve
            For i = 0 To a.Count - 1
                For Each g In b
                    For Each p In Seg.Cross(a(i), g)
                        ' A crossing at an end of either piece is that end exactly, as where two lines meet at a vertex.
                        For Each e In {a(i).P0, a(i).P1, g.P0, g.P1}
                            If e.DistanceTo(p) <= Seg.Eps Then p = e : Exit For
                        Next
                        If a(i).Holds(p) AndAlso g.Holds(p) Then found.Add(New KeyValuePair(Of Double, Point3d)(i + a(i).Nearest(p), p))
                    Next
                Next
            Next
            Dim added As New List(Of Point3d)
            For Each f In found.OrderBy(Function(k) k.Key)
                If Not added.Any(Function(q) q.DistanceTo(f.Value) <= Seg.Eps) Then added.Add(f.Value) : points.Add(f.Value)
            Next
        End Sub

        Public Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim s = Segs(extend), i As Integer
            Dim t = NearestOn(s, givenPoint, i)
            Return s(i).At(t)
        End Function

        Public Function GetDistAtPoint(point As Point3d) As Double
            Dim s = Segs(), i As Integer
            Dim t = NearestOn(s, point, i)
            If s(i).At(t).DistanceTo(point) > Seg.Eps Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            Return DistAt(s, i, t)
        End Function

        Public Function GetPointAtDist(value As Double) As Point3d
            Dim s = Segs(), acc = 0.0
            If s.Count = 0 OrElse value < -Seg.Eps OrElse value > s.Sum(Function(g) g.Length) + Seg.Eps Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            For i = 0 To s.Count - 1
                Dim l = s(i).Length
                If value <= acc + l OrElse i = s.Count - 1 Then Return s(i).At(If(l = 0, 0, Math.Max(0, Math.Min(1, (value - acc) / l))))
                acc += l
            Next
            Return Nothing
        End Function

        ' Parameters: a Line's 0..Length; an Arc's angles StartAngle..StartAngle+TotalAngle (an angle
        ' past 0 on an arc that wraps is also taken); a Circle's 0..2pi; a polyline's vertex index + fraction.
        Public Function GetPointAtParameter(value As Double) As Point3d
            Dim s = Segs(), key = value
            If s.Count = 0 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            If TypeOf Me Is Line Then
                key = If(s(0).Length = 0, 0, value / s(0).Length)
            ElseIf TypeOf Me Is Arc OrElse TypeOf Me Is Circle Then
                If value < s(0).A0 - Seg.Eps Then value += TwoPi
                key = (value - s(0).A0) / s(0).Sw
            End If
            Dim i = Math.Max(0, Math.Min(s.Count - 1, CInt(Math.Floor(key)))), t = key - i
            If (t < 0 AndAlso -t * s(i).Length > Seg.Eps) OrElse (t > 1 AndAlso (t - 1) * s(i).Length > Seg.Eps) Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
            Return s(i).At(Math.Max(0, Math.Min(1, t)))
        End Function

        ' Line: to the left of its direction for d > 0; Arc, Circle: radius + d (none unless positive);
        ' Polyline: to the right of its drawn direction for d > 0.
        Public Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            Dim res As New DBObjectCollection
            If TypeOf Me Is Line Then
                Dim l = CType(Me, Line), side = l.Normal.CrossProduct(l.Delta).GetNormal() * offsetDist
                res.Add(New Line(l.StartPoint + side, l.EndPoint + side))
            ElseIf TypeOf Me Is Arc Then
                Dim a = CType(Me, Arc)
                If a.Radius + offsetDist > Seg.Eps Then res.Add(New Arc(a.Center, a.Normal, a.Radius + offsetDist, a.StartAngle, a.EndAngle))
            ElseIf TypeOf Me Is Circle Then
                Dim c = CType(Me, Circle)
                If c.Radius + offsetDist > Seg.Eps Then res.Add(New Circle(c.Center, c.Normal, c.Radius + offsetDist))
            ElseIf TypeOf Me Is Polyline Then
                Dim p = CType(Me, Polyline).Offset(offsetDist)
                If p IsNot Nothing Then res.Add(p)
            Else
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End If
            For Each e As Entity In res
                e.ColorIndex = ColorIndex
            Next
            Return res
        End Function

        ' The pieces between the points (each taken to its nearest point of the curve), in curve order,
        ' each of the curve's kind (a Circle's are Arcs); a closed curve cut at k points gives k pieces.
        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim s = Segs(), res As New DBObjectCollection, total = s.Sum(Function(g) g.Length)
            Dim cuts As New List(Of Tuple(Of Double, Double, Point3d)) ' distance along, piece index + t, point
            For Each p As Point3d In points
                Dim i As Integer, t = NearestOn(s, p, i), q = s(i).At(t), dist = DistAt(s, i, t)
                If Not IsClosed AndAlso (dist <= Seg.Eps OrElse dist >= total - Seg.Eps) Then Continue For
                If cuts.Any(Function(c) Math.Abs(c.Item1 - dist) <= Seg.Eps OrElse Math.Abs(c.Item1 - dist) >= total - Seg.Eps) Then Continue For
                cuts.Add(Tuple.Create(dist, i + t, If(q.DistanceTo(p) <= Seg.Eps, p, q)))
            Next
            cuts = cuts.OrderBy(Function(c) c.Item1).ToList()
            If IsClosed Then
                If cuts.Count = 0 Then res.Add(CType(Clone(), DBObject)) : Return res
                cuts.Add(Tuple.Create(cuts(0).Item1 + total, cuts(0).Item2 + s.Count, cuts(0).Item3))
            Else
                cuts.Insert(0, Tuple.Create(0.0, 0.0, StartPoint))
                cuts.Add(Tuple.Create(total, CDbl(s.Count), EndPoint))
            End If
            For k = 0 To cuts.Count - 2
                Dim e As Entity
                If TypeOf Me Is Line Then
                    e = New Line(cuts(k).Item3, cuts(k + 1).Item3)
                ElseIf TypeOf Me Is Arc OrElse TypeOf Me Is Circle Then
                    Dim g = s(0)
                    e = New Arc(g.C, g.N, g.R, g.A0 + cuts(k).Item2 * g.Sw, g.A0 + cuts(k + 1).Item2 * g.Sw)
                ElseIf TypeOf Me Is Polyline Then
                    e = CType(Me, Polyline).Part(cuts(k).Item2, cuts(k).Item3, cuts(k + 1).Item2, cuts(k + 1).Item3)
                Else
                    Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
                End If
                e.ColorIndex = ColorIndex
                res.Add(e)
            Next
            Return res
        End Function

        ' Line: ends swapped; Arc, Circle: normal flipped, the same points traced backwards;
        ' polylines: vertex order reversed and bulges negated.
        Public Sub ReverseCurve()
            If TypeOf Me Is Line Then
                Dim p = StartPoint
                StartPoint = EndPoint : EndPoint = p
            ElseIf TypeOf Me Is Arc Then
                Dim a = CType(Me, Arc), e = a.EndPoint, total = a.TotalAngle
                a.Normal = a.Normal.Negate()
                a.StartAngle = a.AngleOfPoint(e)
                a.EndAngle = a.StartAngle + total
            ElseIf TypeOf Me Is Circle Then
                CType(Me, Circle).Normal = CType(Me, Circle).Normal.Negate()
            ElseIf TypeOf Me Is Polyline Then
                CType(Me, Polyline).Reverse()
            ElseIf TypeOf Me Is Polyline2d Then
                Dim p = CType(Me, Polyline2d), old = p.Vertices.ToList(), n = old.Count
                p.Vertices = Enumerable.Range(0, n).Select(Function(j) New KeyValuePair(Of Point3d, Double)(old(n - 1 - j).Key,
                    If(p.Closed OrElse j < n - 1, -old(((n - 2 - j) Mod n + n) Mod n).Value, 0))).ToList()
            Else
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End If
        End Sub

        ' A polyline's segments as Line and Arc entities in order (a clockwise segment becomes a
        ' counterclockwise Arc from its end to its start); a Line or an Arc gives a copy of itself.
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            If TypeOf Me Is Circle Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            For Each g In Segs()
                If g.Length = 0 Then Continue For
                Dim e As Entity
                If g.IsArc Then
                    e = New Arc(g.C, g.N, g.R, If(g.Sw > 0, g.A0, g.A0 + g.Sw), If(g.Sw > 0, g.A0 + g.Sw, g.A0))
                Else
                    e = New Line(g.P0, g.P1)
                End If
                e.ColorIndex = ColorIndex
                entitySet.Add(e)
            Next
        End Sub

        ' Ends of the pieces, and for arcs their extreme points along each world axis inside the sweep.
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim s = Segs()
                If s.Count = 0 Then Return New Extents3d(StartPoint, StartPoint)
                Dim box As New Extents3d(s(0).P0, s(0).P0)
                For Each g In s
                    box.AddPoint(g.P1)
                    If Not g.IsArc Then Continue For
                    For Each uv In {(g.U.X, g.V.X), (g.U.Y, g.V.Y), (g.U.Z, g.V.Z)}
                        Dim a = Math.Atan2(uv.Item2, uv.Item1)
                        For Each x In {a, a + Math.PI}
                            If g.FractionOf(x) <= 1 Then box.AddPoint(g.Ang(x))
                        Next
                    Next
                Next
                Return box
            End Get
        End Property
    End Class

    Partial Public Class Polyline
        Public ReadOnly Property Length As Double
            Get
                Return Segs().Sum(Function(g) g.Length)
            End Get
        End Property

        ' Vertices in reverse order; the bulge of each new segment is minus that of the old one it retraces.
        Friend Sub Reverse()
            Dim old = Vertices.ToList(), n = old.Count
            For j = 0 To n - 1
                Dim sg = old(((n - 2 - j) Mod n + n) Mod n)
                Dim last = Not Closed AndAlso j = n - 1
                Vertices(j) = New Vertex With {.Point = old(n - 1 - j).Point, .Bulge = If(last, 0, -sg.Bulge),
                                               .StartWidth = If(last, 0, sg.EndWidth), .EndWidth = If(last, 0, sg.StartWidth)}
            Next
        End Sub

        Private Function ToPlane(p As Point3d) As Point2d
            Dim q = p.TransformBy(ToWorld.Inverse())
            Return New Point2d(q.X, q.Y)
        End Function

        ' The part between k0 < k1 (segment index + fraction, past the last vertex for a closed one),
        ' starting exactly on p0 and ending on p1.
        Friend Function Part(k0 As Double, p0 As Point3d, k1 As Double, p1 As Point3d) As Polyline
            Dim pl As New Polyline With {.Normal = Normal, .Elevation = Elevation}
            Dim n = Vertices.Count, cur = k0, pt = p0
            Do
                Dim j = Math.Min(CInt(Math.Floor(cur + 0.000000001)), CInt(Math.Ceiling(k1 - 0.000000001)) - 1)
                Dim nxt = Math.Min(j + 1, k1)
                pl.AddVertexAt(pl.NumberOfVertices, ToPlane(pt), Math.Tan(Math.Atan(Vertices(j Mod n).Bulge) * (nxt - cur)), 0, 0)
                If nxt >= k1 Then Exit Do
                cur = nxt : pt = GetPoint3dAt((j + 1) Mod n)
            Loop
            pl.AddVertexAt(pl.NumberOfVertices, ToPlane(p1), 0, 0, 0)
            Return pl
        End Function

        ' Offset to the right of the drawn direction, worked in the polyline's plane: each segment moved
        ' (an arc's radius changed by +-d), neighbours meeting where they cross, nearest the old vertex.
        Friend Function Offset(d As Double) As Polyline
            Dim vs As New List(Of Vertex) ' without repeated points
            For Each v In Vertices
                Dim w = v
                If vs.Count > 0 AndAlso vs(vs.Count - 1).Point.GetVectorTo(v.Point).Length <= Seg.Eps Then
                    w.Point = vs(vs.Count - 1).Point : vs(vs.Count - 1) = w
                Else
                    vs.Add(w)
                End If
            Next
            If Closed AndAlso vs.Count > 1 AndAlso vs(0).Point.GetVectorTo(vs(vs.Count - 1).Point).Length <= Seg.Eps Then vs.RemoveAt(vs.Count - 1)
            Dim n = vs.Count, ns = If(Closed, n, n - 1)
            If ns < 1 Then Return Nothing
            Dim P = Function(i As Integer) New Point3d(vs(i Mod n).Point.X, vs(i Mod n).Point.Y, 0)
            Dim offs As New List(Of Seg)
            For i = 0 To ns - 1
                Dim g = Seg.Bulged(P(i), P(i + 1), vs(i).Bulge, Vector3d.ZAxis)
                If g.IsArc Then
                    Dim r = g.R + d * Math.Sign(g.Sw)
                    If r <= Seg.Eps Then Return Nothing
                    g = Seg.Ar(g.C, g.N, r, g.A0, g.Sw)
                Else
                    Dim side = (g.P1 - g.P0).CrossProduct(Vector3d.ZAxis).GetNormal() * d
                    g = Seg.Ln(g.P0 + side, g.P1 + side)
                End If
                offs.Add(g)
            Next
            ' At each vertex: one point, or the two ends joined by a line where the pieces never cross.
            Dim joins As New List(Of List(Of Point3d))
            For k = 0 To n - 1
                If Not Closed AndAlso k = 0 Then joins.Add(New List(Of Point3d) From {offs(0).P0}) : Continue For
                If Not Closed AndAlso k = n - 1 Then joins.Add(New List(Of Point3d) From {offs(ns - 1).P1}) : Continue For
                Dim a = offs((k - 1 + ns) Mod ns), b = offs(k), c = Seg.Cross(a, b), old = P(k)
                If a.P1.DistanceTo(b.P0) <= Seg.Eps Then
                    joins.Add(New List(Of Point3d) From {a.P1})
                ElseIf c.Count > 0 Then
                    joins.Add(New List(Of Point3d) From {c.OrderBy(Function(q) q.DistanceTo(old)).First()})
                Else
                    joins.Add(New List(Of Point3d) From {a.P1, b.P0})
                End If
            Next
            Dim pl As New Polyline With {.Normal = Normal, .Elevation = Elevation, .Closed = Closed}
            For k = 0 To n - 1
                Dim j = joins(k), q0 = j(j.Count - 1), bulge = 0.0
                If j.Count = 2 Then pl.AddVertexAt(pl.NumberOfVertices, New Point2d(j(0).X, j(0).Y), 0, 0, 0)
                If k < ns AndAlso offs(k).IsArc Then
                    Dim g = offs(k), sweep = g.AngleOf(joins((k + 1) Mod n)(0)) - g.AngleOf(q0)
                    bulge = Math.Tan((g.Sw + Math.IEEERemainder(sweep - g.Sw, TwoPi)) / 4)
                End If
                pl.AddVertexAt(pl.NumberOfVertices, New Point2d(q0.X, q0.Y), bulge, 0, 0)
            Next
            Return pl
        End Function

        ' Appends each Line, Arc or Polyline whose end meets this polyline's end (or prepends it where
        ' it meets the start), reversed as needed, until none is left; one that never meets throws.
        Public Sub JoinEntities(otherEntities As Entity())
            Dim left = otherEntities.Where(Function(e) e IsNot Nothing).ToList()
            While left.Count > 0
                Dim joined = left.FirstOrDefault(Function(e) JoinOne(e))
                If joined Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
                left.Remove(joined)
            End While
        End Sub

        Private Function JoinOne(e As Entity) As Boolean
            Dim pts As New List(Of Point2d), bulges As New List(Of Double)
            If TypeOf e Is Line OrElse TypeOf e Is Arc Then
                Dim c = CType(e, Curve), a = TryCast(e, Arc)
                pts.Add(ToPlane(c.StartPoint)) : pts.Add(ToPlane(c.EndPoint))
                bulges.Add(If(a Is Nothing, 0, Math.Tan(a.TotalAngle / 4) * Math.Sign(a.Normal.DotProduct(Normal))))
            ElseIf TypeOf e Is Polyline Then
                Dim p = CType(e, Polyline), sense = Math.Sign(p.Normal.DotProduct(Normal))
                For i = 0 To p.NumberOfVertices - 1
                    pts.Add(ToPlane(p.GetPoint3dAt(i)))
                Next
                For i = 0 To p.NumberOfSegments - 1
                    bulges.Add(p.GetBulgeAt(i) * sense)
                Next
                If p.Closed Then pts.Add(pts(0))
            Else
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End If
            If pts.Count < 2 Then Return True
            If Vertices.Count = 0 Then
                For i = 0 To pts.Count - 1
                    AddVertexAt(i, pts(i), If(i < bulges.Count, bulges(i), 0), 0, 0)
                Next
                Return True
            End If
            Dim near = Function(a As Point2d, b As Point2d) a.GetVectorTo(b).Length <= Seg.Eps
            Dim first = Vertices(0).Point, last = Vertices(Vertices.Count - 1).Point
            Dim atEnd = near(pts(0), last) OrElse near(pts(pts.Count - 1), last)
            If Not atEnd AndAlso Not near(pts(0), first) AndAlso Not near(pts(pts.Count - 1), first) Then Return False
            If If(atEnd, Not near(pts(0), last), Not near(pts(pts.Count - 1), first)) Then ' turn it round
                pts.Reverse()
                bulges = Enumerable.Reverse(bulges).Select(Function(b) -b).ToList()
            End If
            If atEnd Then ' the shared vertex is kept, the piece's copy of it dropped
                SetBulgeAt(Vertices.Count - 1, bulges(0))
                For i = 1 To pts.Count - 1
                    AddVertexAt(NumberOfVertices, pts(i), If(i < bulges.Count, bulges(i), 0), 0, 0)
                Next
            Else
                For i = 0 To pts.Count - 2
                    AddVertexAt(i, pts(i), bulges(i), 0, 0)
                Next
            End If
            Return True
        End Function
    End Class

End Namespace
