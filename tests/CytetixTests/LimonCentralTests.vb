' CalculLimonCentral as a user runs it from the console (the example scripts), then the rules its
' treads in section, bent supports and unfolded supports rest on.
Imports System.IO
Imports Autodesk.AutoCAD.Runtime
Imports AcadConsole
Imports Cytetix.Application

' Every test class sets or reads AutoCAD's one active document: they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LimonCentralTests

    Private Shared Function Example(name As String) As String
        Dim dir As New DirectoryInfo(AppContext.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, "examples"))
            dir = dir.Parent
        End While
        Return File.ReadAllText(Path.Combine(dir.FullName, "examples", name))
    End Function

    ' The returned list by group name ("LINE", "ARC", "VD", "PLT", "TXT", "SUP"), each 5016 ... 5017 a list.
    Private Shared Function Groups(host As Host) As List(Of KeyValuePair(Of String, List(Of Object)))
        Dim stack As New Stack(Of List(Of Object))
        stack.Push(New List(Of Object))
        For Each v In CType(host.LastResult, ResultBuffer).AsArray()
            If v.TypeCode = LispDataType.ListBegin Then
                Dim l As New List(Of Object)
                stack.Peek().Add(l)
                stack.Push(l)
            ElseIf v.TypeCode = LispDataType.ListEnd Then
                stack.Pop()
            Else
                stack.Peek().Add(v.Value)
            End If
        Next
        Return stack.Pop().Cast(Of List(Of Object)).Select(Function(g) New KeyValuePair(Of String, List(Of Object))(g(0)(0), g)).ToList()
    End Function

    ' Where the section's end lines stand (one for each walking-line element), from the insertion point at 5000.
    Private Shared Function EndLines(host As Host) As List(Of Double)
        Return host.Database.ModelSpaceEntities.OfType(Of Line)() _
            .Where(Function(l) l.StartPoint.Y = 0 AndAlso l.EndPoint.Y = 1800 AndAlso l.StartPoint.X = l.EndPoint.X) _
            .Select(Function(l) l.StartPoint.X - 5000).ToList()
    End Function

    ' A returned point, to 0.001.
    Private Shared Sub Near(x As Double, y As Double, actual As Point3d)
        Assert.True(New Point3d(x, y, 0).DistanceTo(actual) < 0.001, $"expected ({x}, {y}), got {actual}")
    End Sub

    <Fact>
    Public Sub StraightFlight_OneStraightPiece_PlatesAndOneSupportATread()
        Dim host As New Host()
        host.Run(Example("limon-droit.scr"))
        Dim g = Groups(host)

        Assert.Equal({"LINE", "VD", "PLT", "SUP"}, g.Select(Function(x) x.Key))
        ' The piece ends at the 8th going of 250 from the insertion point (5000,0), its top on the
        ' clearance line (8 rises of 180 less S_LIM_JEU 100), its bottom Prof_Ht 250 square to the pitch.
        Dim corners As List(Of Point3d) = CType(g(0).Value(1), List(Of Object)).Cast(Of Point3d).ToList() ' HG BG HD BD
        Assert.Equal(New Point3d(7000, 1340, 0), corners(2))
        Assert.Equal(250 * Math.Sqrt(1 + 0.72 ^ 2), corners(2).Y - corners(3).Y, 6)
        ' Both plates, drilled S_FIX_PLT_ENTRPERC inside their edges: 200 by 150 between the holes.
        Dim plates As List(Of Object) = g(2).Value(1)
        Assert.Equal({"PLT1", "PLT2"}, plates.Select(Function(p) CStr(p(0))))
        Dim holes As List(Of Point3d) = CType(plates(0), List(Of Object)).Skip(3).Cast(Of Point3d).ToList()
        Assert.Equal(200, holes(0).DistanceTo(holes(1)), 6)
        Assert.Equal(150, holes(1).DistanceTo(holes(2)), 6)
        ' One support a tread, in climbing order: their treads one going and one rise apart.
        Dim supports As List(Of Object) = g(3).Value.Skip(1).ToList()
        Assert.Equal(Enumerable.Range(0, 8), supports.Select(Function(s) CInt(s(0)(1))))
        Dim centres As List(Of Point3d) = supports.Select(Function(s) CType(s(4)(1), Point3d)).ToList()
        Assert.Equal(250, centres(1).X - centres(0).X, 6)
        Assert.Equal(180, centres(1).Y - centres(0).Y, 6)
        ' The nose fold is square to the pitch (atan 0.72), the back fold its supplement.
        Assert.Equal(90 - Math.Atan(0.72) * 180 / Math.PI, CDbl(supports(0)(3)(3)), 6)
        Assert.Equal(90 + Math.Atan(0.72) * 180 / Math.PI, CDbl(supports(0)(2)(3)), 6)
    End Sub

    <Fact>
    Public Sub QuarterTurn_ThreePiecesEndingWhereTheWalkingLineTurns()
        Dim host As New Host()
        host.Run(Example("limon-quart.scr"))
        Dim g = Groups(host)

        Assert.Equal({"LINE", "ARC", "LINE", "VD", "PLT", "TXT", "SUP"}, g.Select(Function(x) x.Key))
        Dim std As List(Of Object) = g(4).Value(1)
        Assert.Equal({"STD1", "STD2"}, std.Select(Function(p) CStr(p(0))))
        ' No plates: the points they would be centred on, at the middle of each end of the stringer
        ' and of its top view.
        Near(5283.374, -50, std(0)(1)) : Near(5283.374, -600, std(0)(2))
        Near(7790, 1754.771, std(1)(1)) : Near(8290, 1754.771, std(1)(2))
        Assert.Equal(10, g(6).Value.Count - 1)
        ' The end lines, developed along the walking line: 700, then the quarter arc of radius 600,
        ' then the 10th going of 250.
        Dim ends As List(Of Double) = EndLines(host)
        Assert.Equal(3, ends.Count)
        Assert.Equal(700, ends(0), 4)
        Assert.Equal(700 + 300 * Math.PI, ends(1), 2)
        Assert.Equal(2500, ends(2), 4)
        ' The curved piece's sheets, templates and stiffener are in the drawing.
        Dim ids As IEnumerable(Of ObjectId) = g(1).Value.Skip(1).SelectMany(Function(l) CType(l, List(Of Object)).OfType(Of ObjectId))
        Assert.Equal(11, ids.Count())
        Assert.All(ids, Sub(id) Assert.Contains(host.Database.ModelSpaceEntities, Function(e) e.ObjectId = id))
    End Sub

    <Fact>
    Public Sub QuarterTurnToTheRight_ArcEndingBetweenTwoTreads()
        Dim host As New Host()
        host.Run(Example("limon-quart-droite.scr"))

        ' The arc runs backwards along the walking line and its last tread crosses it twice; its end
        ' line stands where the arc ends, 800 + 300π along the walking line.
        Assert.Equal({"LINE", "ARC", "LINE", "VD", "PLT", "TXT", "SUP"}, Groups(host).Select(Function(x) x.Key))
        Dim ends As List(Of Double) = EndLines(host)
        Assert.Equal(3, ends.Count)
        Assert.Equal(800, ends(0), 4)
        Assert.Equal(800 + 300 * Math.PI, ends(1), 2)
        Assert.Equal(2500, ends(2), 4)
    End Sub

    <Fact>
    Public Sub BottomPlateOnly_TopEndTakesTheStandardThickness()
        Dim host As New Host()
        host.Run(Example("limon-quart.scr").Replace("(""S_FIX_PLT_HT_FLG"" 0)", "(""S_FIX_PLT_HT_FLG"" 1)"))
        Dim g = Groups(host)

        ' The last piece ends S_LIM_GARD_HTE 300 less S_STD_EP 10 past its end line at 2500.
        Dim corners As List(Of Object) = g(2).Value(1) ' HG BG HD BD
        Assert.Equal(7790, CType(corners(2), Point3d).X, 6)
        Dim plates As List(Of Object) = g(4).Value(1)
        Assert.Equal({"PLT1", "STD2"}, plates.Select(Function(p) CStr(p(0))))
        Near(7790, 1754.771, plates(1)(1)) : Near(8290, 1754.771, plates(1)(2))
    End Sub

    <Fact>
    Public Sub Esc_AtTheInsertion_KeepsNothingAndReturnsNil()
        Dim host As New Host()
        Dim transcript As String = host.Run(Example("limon-echap.scr"))

        Assert.Contains("Point d'insertion : *Cancel*", transcript)
        Assert.Null(host.LastResult)
        Assert.Equal(9, host.Database.ModelSpaceEntities.Count())
        Assert.All(host.Database.ModelSpaceEntities, Sub(e) Assert.Equal(256, e.ColorIndex))
    End Sub

    ' A tread of the straight flight's top view: the walking line along X, tread Numero from its nose
    ' at Numero x 250 to its back one going and an overhang further.
    Private Shared Function Tread(numero As Integer, depth As Double, lgSousMarches As Line) As Ces_MarcheVueCoupe
        Dim foul As New Polyline()
        foul.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
        foul.AddVertexAt(1, New Point2d(2000, 0), 0, 0, 0)
        Dim outline As New Polyline() With {.Closed = True}
        For Each p In {New Point2d(numero * 250, -400), New Point2d(numero * 250 + depth, -400), New Point2d(numero * 250 + depth, 400), New Point2d(numero * 250, 400)}
            outline.AddVertexAt(outline.NumberOfVertices, p, 0, 0, 0)
        Next
        Return New Ces_MarcheVueCoupe(numero, 40, 250, lgSousMarches, foul, 180, outline, LimonCentral.Ordre.Intermédiaire, 8)
    End Function

    <Fact>
    Public Sub MarcheVueCoupe_OverhangAndSection_FollowTheClimb()
        ' Deeper than the going: the overhang is the difference, the section runs from the nose less
        ' the overhang to the back, its top at the tread's rise.
        Dim rising As Ces_MarcheVueCoupe = Tread(2, 280, New Line(New Point3d(0, 0, 0), New Point3d(2000, 1440, 0)))
        Assert.Equal(30, rising.Dépassé, 6)
        Assert.Equal(Ces_MarcheVueCoupe.Monter.Montée_Droit, rising._Monter)
        Dim box As Extents3d = rising.MarcheVueCoupe.GeometricExtents
        Assert.Equal(New Point3d(470, 500, 0), box.MinPoint)
        Assert.Equal(New Point3d(750, 540, 0), box.MaxPoint)
        ' Shallower than the going: a negative overhang; a climb towards -X mirrors the section.
        Dim leftward As Ces_MarcheVueCoupe = Tread(2, 240, New Line(New Point3d(0, 0, 0), New Point3d(-2000, 1440, 0)))
        Assert.Equal(-10, leftward.Dépassé, 6)
        Assert.Equal(Ces_MarcheVueCoupe.Monter.Montée_Gauche, leftward._Monter)
        box = leftward.MarcheVueCoupe.GeometricExtents
        Assert.Equal(-750, box.MinPoint.X, 6)
        Assert.Equal(-510, box.MaxPoint.X, 6)
    End Sub

    <Fact>
    Public Sub Supports_BentInSectionThenUnfolded()
        Dim clearance As New Line(New Point3d(0, -100, 0), New Point3d(2000, 1340, 0))
        Dim march As Ces_MarcheVueCoupe = Tread(2, 280, New Line(New Point3d(0, 0, 0), New Point3d(2000, 1440, 0)))
        Dim bent As New Ces_SupportMarcheCoupe(march, 30, 30, 0.4, 4, 6, clearance)

        ' Legs from X1 and X2 inside the tread's ends, dropped square onto the clearance line.
        Assert.Equal(New Point3d(500, 500, 0), bent.SMP1)
        Assert.Equal(New Point3d(720, 500, 0), bent.SMP2)
        Assert.True(Cytetix.Ces_Geometrie.Ces_Curve.IsPointOnCurve(clearance, bent.SMP3))
        Assert.Equal(0, (bent.SMP1 - bent.SMP3).DotProduct(clearance.Delta), 6)
        ' Sheet outline: exterior back, interior forward, with the two bends on each side.
        Dim sheet As Polyline = bent.SMT_Tole
        Assert.Equal(12, sheet.NumberOfVertices)
        Assert.Equal(4, Enumerable.Range(0, 12).Count(Function(i) sheet.GetBulgeAt(i) <> 0))
        ' The back of the middle flange is what is left of the tread past X5.
        Assert.Equal(250 + 30 - bent.X5, bent.X7, 6)
        ' Climbing left, the mirror image: the same positions, measured from the right edge.
        Dim leftward As New Ces_SupportMarcheCoupe(Tread(2, 280, New Line(New Point3d(0, 0, 0), New Point3d(-2000, 1440, 0))), 30, 30, 0.4, 4, 6,
                                                   New Line(New Point3d(0, -100, 0), New Point3d(-2000, 1340, 0)))
        For Each x In {(bent.X3, leftward.X3), (bent.X4, leftward.X4), (bent.X5, leftward.X5), (bent.X7, leftward.X7)}
            Assert.Equal(x.Item1, x.Item2, 6)
        Next

        ' Unfolded: the nose and back fold lines span both support widths, F2 apart.
        Dim unfolded As New Ces_SupportMarcheDépliée(bent, 190, 300, 300, 20)
        Assert.Equal(600, unfolded.Lg_Nm.Length, 6)
        Assert.Equal(600, unfolded.Lg_Dm.Length, 6)
        Assert.Equal(bent.F2, unfolded.Lg_Nm.GetClosestPointTo(unfolded.Lg_Dm.StartPoint, True).DistanceTo(unfolded.Lg_Dm.StartPoint), 4)
        Assert.True(unfolded.Pl_Sup_Dépliée.Closed)
    End Sub
End Class
