' The plug-in's jobs run as a user runs them: through the host console, which loads the plug-in
' assemblies, registers their commands and LISP functions by reflection, and reads a script.
Imports AcadConsole

Public Class ConsoleTests
    ''' <summary>
    ''' Two lines meeting square at (10,0), the first along X from the origin and the second up to
    ''' (10,8); the trailing line feed lets a command follow directly in the same script.
    ''' </summary>
    Private Const Corner As String = "LINE 0,0 10,0" & vbLf & "LINE 10,0 10,8" & vbLf

    <Fact>
    Public Sub TA_WritesLeftCenterRightTextsWithRedPointsAndSetsPDMODE()
        Dim host As New Host()
        ' TA runs on an empty drawing, so every text and point found below was made by the
        ' command.
        Dim transcript As String = host.Run("TA")

        Dim texts As List(Of DBText) = host.Database.ModelSpaceEntities.OfType(Of DBText)().ToList()
        Dim points As List(Of DBPoint) = host.Database.ModelSpaceEntities.OfType(Of DBPoint)().ToList()
        Assert.Equal({"Left", "Center", "Right"}, texts.Select(Function(t) t.TextString))
        Assert.Equal({TextHorizontalMode.TextLeft, TextHorizontalMode.TextCenter, TextHorizontalMode.TextRight}, texts.Select(Function(t) t.HorizontalMode))
        Assert.All(texts, Sub(t) Assert.Equal(0.5, t.Height))
        ' All three texts and their points sit on X 3, stacked 3 apart in Y, in the order Left,
        ' Center, Right from the bottom.
        Dim places As Point3d() = {New Point3d(3, 3, 0), New Point3d(3, 6, 0), New Point3d(3, 9, 0)}
        Assert.Equal(places, texts.Select(Function(t) t.Position))
        Assert.Equal(places, points.Select(Function(p) p.Position))
        ' The left-justified text is skipped here: only the centred and right-justified texts have
        ' their alignment point checked against the same places.
        Assert.Equal(places.Skip(1), texts.Skip(1).Select(Function(t) t.AlignmentPoint))
        Assert.All(points, Sub(p) Assert.Equal(1, p.ColorIndex))
        Assert.Contains("DBText <Entity 9> ByLayer ""Right"" position (3 9 0) alignment (3 9 0) height 0.5 TextRight TextBase", transcript)
        Assert.Contains("DBPoint <Entity 10> colour 1 (red) at (3 9 0)", transcript)
        Assert.Contains("PDMODE = 2", transcript)
    End Sub

    <Fact>
    Public Sub FLT_AsksAgainForAPositiveRadius_ThenDrawsATangentArcAndTrimsBothLines()
        Dim host As New Host()
        ' Answers in order: radius 0, which is rejected; -1, also rejected; then 2, then a pick at
        ' (5,0) on the first line and one at (10,5) on the second.
        Dim transcript As String = host.Run(Corner & "FLT" & vbLf & "0" & vbLf & "-1" & vbLf & "2" & vbLf & "5,0" & vbLf & "10,5")

        ' Carriage returns are removed so that the prompt, its echoed answer and the message can
        ' be matched across a single line feed.
        Assert.Contains("Enter the fillet radius: 0" & vbLf & "Value must be nonzero.", transcript.Replace(vbCr, ""))
        Assert.Contains("Value must be positive.", transcript)
        Dim fillet As Arc = host.Database.ModelSpaceEntities.OfType(Of Arc)().Single()
        Dim lines As List(Of Line) = host.Database.ModelSpaceEntities.OfType(Of Line)().ToList()
        Assert.Equal(2, lines.Count)
        Assert.Equal(2, fillet.Radius, 6)
        Assert.Equal(Math.PI / 2, fillet.TotalAngle, 6)
        For Each l In lines
            ' Tangent: the centre lies at the radius from the line and the line ends on the arc.
            Dim d As Vector3d = l.Delta.GetNormal()
            ' For the unit direction d, |(C - S) x d| is the centre's distance from the line's
            ' full extension, which must equal the radius 2.
            Assert.Equal(2, (fillet.Center - l.StartPoint).CrossProduct(d).Length, 6)
            Assert.True(l.StartPoint.IsEqualTo(fillet.StartPoint) OrElse l.StartPoint.IsEqualTo(fillet.EndPoint))
        Next
        ' With centre (8,2) and radius 2, the tangent points are (8,0) and (10,2), so the trimmed
        ' lines run 8 back to (0,0) and 6 up to (10,8).
        Assert.Equal(8, lines(0).Length, 6)
        Assert.Equal(6, lines(1).Length, 6)
        ' The arc turns counterclockwise from (8,0) at 270 degrees to (10,2) at 0 degrees, a
        ' quarter turn.
        Assert.Contains("Arc <Entity 7> ByLayer centre (8 2 0) radius 2 angles 270 to 0", transcript)
    End Sub

    ''' <summary>
    ''' Cases: Esc at the radius prompt; Esc at the first pick after the class-qualified command
    ''' name; two parallel lines; a polyline picked instead of a line. An empty alert matches any
    ''' transcript.
    ''' </summary>
    <Theory>
    <InlineData(Corner, "FLT|*Cancel*", "")>
    <InlineData(Corner, "FilletLines.FLT|2|5,0|*Cancel*", "")>
    <InlineData("LINE 0,0 10,0" & vbLf & "LINE 0,5 10,5" & vbLf, "FLT|2|5,0|5,5", "** Alert: Lines are colinear or does not intersects")>
    <InlineData("PLINE 0,0 10,0 10,8" & vbLf & "LINE 0,5 10,5" & vbLf, "FLT|2|5,0|5,5", "** Alert: Selected objects are not lines")>
    Public Sub FLT_LeavesTheDrawingAsItWas_OnEscParallelLinesOrNotLines(drawing As String, answers As String, alert As String)
        Dim host As New Host()
        ' The drawing is made in its own run so that the listing taken next holds only the setup.
        host.Run(drawing & "LIST")
        Dim before As String = host.Listing()

        ' Each pipe in the answers becomes a line feed, giving one answer per prompt.
        Dim transcript As String = host.Run(answers.Replace("|", vbLf))

        Assert.Equal(before, host.Listing())
        Assert.Contains(alert, transcript)
        ' This also shows that the class-qualified name FilletLines.FLT is accepted as a command.
        Assert.DoesNotContain("Unknown command", transcript)
    End Sub
End Class
