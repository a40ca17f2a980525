' Stands in for AutoCAD's command line (the host): LIST prints model space one entity a line, with
' its geometry rounded to 4 decimals, and the system variables set; SVG draws it for a person to see.
Imports System.Globalization
Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices

Partial Public Class Host
    Private Shared ReadOnly ColourNames As String() = {"ByBlock", "red", "yellow", "green", "cyan", "blue", "magenta", "white"}

    Private Shared Function N(v As Double) As String
        Dim s As String = Math.Round(v, 4).ToString("0.####", CultureInfo.InvariantCulture)
        Return If(s = "-0", "0", s)
    End Function

    Private Shared Function Xyz(pt As Point3d) As String
        Return "(" & N(pt.X) & " " & N(pt.Y) & " " & N(pt.Z) & ")"
    End Function

    Private Shared Function Deg(radians As Double) As String
        Return N(radians * 180 / Math.PI)
    End Function

    Private Shared Function Colour(i As Integer) As String
        Return If(i = 256, "ByLayer", If(i >= 0 AndAlso i < 8, "colour " & i & " (" & ColourNames(i) & ")", "colour " & i))
    End Function

    ''' <summary>
    ''' AutoCAD's LIST first asks for objects and prints a block of several lines per object. This
    ''' one asks nothing and writes every model space entity on one line. Types not matched below
    ''' get only their type, name and colour. It then adds every system variable set in the session,
    ''' sorted by name, which AutoCAD's LIST does not show.
    ''' </summary>
    Public Function Listing() As String
        Dim sb As New StringBuilder()
        For Each e In Database.ModelSpaceEntities
            sb.Append(e.GetType().Name & " " & Name(e.ObjectId) & " " & Colour(e.ColorIndex) & " ")
            Select Case True
                Case TypeOf e Is Line
                    Dim l As Line = CType(e, Line)
                    sb.Append("from " & Xyz(l.StartPoint) & " to " & Xyz(l.EndPoint))
                Case TypeOf e Is Arc
                    Dim a As Arc = CType(e, Arc)
                    sb.Append("centre " & Xyz(a.Center) & " radius " & N(a.Radius) & " angles " & Deg(a.StartAngle) & " to " & Deg(a.EndAngle) &
                              " from " & Xyz(a.StartPoint) & " to " & Xyz(a.EndPoint) & If(a.Normal.Equals(Vector3d.ZAxis), "", " normal " & Xyz(Point3d.Origin + a.Normal)))
                Case TypeOf e Is Circle
                    Dim c As Circle = CType(e, Circle)
                    sb.Append("centre " & Xyz(c.Center) & " radius " & N(c.Radius))
                Case TypeOf e Is Polyline
                    Dim pl As Polyline = CType(e, Polyline)
                    sb.Append("vertices")
                    For i As Integer = 0 To pl.NumberOfVertices - 1
                        Dim v As Point2d = pl.GetPoint2dAt(i)
                        sb.Append(" (" & N(v.X) & " " & N(v.Y) & If(pl.GetBulgeAt(i) = 0, "", " bulge " & N(pl.GetBulgeAt(i))) & ")")
                    Next
                    sb.Append(If(pl.Closed, " closed", " open"))
                    If Not pl.Normal.Equals(Vector3d.ZAxis) OrElse pl.Elevation <> 0 Then sb.Append(" normal " & Xyz(Point3d.Origin + pl.Normal) & " elevation " & N(pl.Elevation))
                Case TypeOf e Is DBText
                    Dim t As DBText = CType(e, DBText)
                    sb.Append("""" & t.TextString & """ position " & Xyz(t.Position) & " alignment " & Xyz(t.AlignmentPoint) & " height " & N(t.Height) &
                              " " & t.HorizontalMode.ToString() & " " & t.VerticalMode.ToString() & If(t.Rotation = 0, "", " rotation " & Deg(t.Rotation)))
                Case TypeOf e Is DBPoint
                    sb.Append("at " & Xyz(CType(e, DBPoint).Position))
                Case TypeOf e Is Hatch
                    Dim h As Hatch = CType(e, Hatch)
                    sb.Append("pattern " & h.PatternName & " (" & h.PatternType.ToString() & ") loops " & String.Join(" ", h.Loops.Select(AddressOf Name)))
            End Select
            sb.AppendLine()
        Next
        For Each v In Application.SystemVariables.OrderBy(Function(kv) kv.Key)
            sb.AppendLine(v.Key.ToUpperInvariant() & " = " & Convert.ToString(v.Value, CultureInfo.InvariantCulture))
        Next
        Return sb.ToString()
    End Function

#Region "SVG"

    ' Points that bound what an entity draws.
    Private Shared Iterator Function Outline(e As Entity) As IEnumerable(Of Point3d)
        Select Case True
            Case TypeOf e Is Line
                Yield CType(e, Line).StartPoint
                Yield CType(e, Line).EndPoint
            Case TypeOf e Is Arc, TypeOf e Is Circle
                Dim c As Point3d = If(TypeOf e Is Arc, CType(e, Arc).Center, CType(e, Circle).Center)
                Dim r As Double = If(TypeOf e Is Arc, CType(e, Arc).Radius, CType(e, Circle).Radius)
                Yield c + New Vector3d(r, r, 0)
                Yield c - New Vector3d(r, r, 0)
            Case TypeOf e Is Polyline
                Dim pl As Polyline = CType(e, Polyline)
                For i As Integer = 0 To pl.NumberOfVertices - 1
                    Dim v As Point3d = pl.GetPoint3dAt(i)
                    Dim reach As Double = If(pl.GetBulgeAt(i) = 0, 0, v.DistanceTo(pl.GetPoint3dAt((i + 1) Mod pl.NumberOfVertices)) * Math.Max(1, Math.Abs(pl.GetBulgeAt(i))))
                    Yield v + New Vector3d(reach, reach, 0)
                    Yield v - New Vector3d(reach, reach, 0)
                Next
            Case TypeOf e Is DBPoint
                Yield CType(e, DBPoint).Position
            Case TypeOf e Is DBText
                Yield e.GeometricExtents.MinPoint
                Yield e.GeometricExtents.MaxPoint
        End Select
    End Function

    Private Shared Function SvgArc(a As Point3d, b As Point3d, radius As Double, large As Boolean, counterclockwise As Boolean) As String
        ' y is flipped, so a counterclockwise arc is drawn with SVG's sweep flag 0.
        Return " A " & N(radius) & " " & N(radius) & " 0 " & If(large, 1, 0) & " " & If(counterclockwise, 0, 1) & " " & N(b.X) & " " & N(-b.Y)
    End Function

    ' The drawing as an SVG document: y flipped, the view fitted to what is drawn.
    Public Function Svg() As String
        Dim entities As List(Of Entity) = Database.ModelSpaceEntities.ToList()
        Dim pts As List(Of Point3d) = entities.SelectMany(AddressOf Outline).ToList()
        If pts.Count = 0 Then pts.Add(Point3d.Origin)
        Dim x0 As Double = pts.Min(Function(q) q.X), x1 As Double = pts.Max(Function(q) q.X)
        Dim y0 As Double = pts.Min(Function(q) q.Y), y1 As Double = pts.Max(Function(q) q.Y)
        Dim margin As Double = Math.Max(Math.Max(x1 - x0, y1 - y0) * 0.05, 1)
        Dim w As Double = x1 - x0 + 2 * margin, h As Double = y1 - y0 + 2 * margin
        Dim dot As Double = Math.Max(w, h) / 200
        Dim sb As New StringBuilder()
        sb.AppendLine("<svg xmlns=""http://www.w3.org/2000/svg"" width=""800"" height=""" & N(800 * h / w) & """ viewBox=""" & N(x0 - margin) & " " & N(-y1 - margin) & " " & N(w) & " " & N(h) & """>")
        sb.AppendLine("<rect x=""" & N(x0 - margin) & """ y=""" & N(-y1 - margin) & """ width=""" & N(w) & """ height=""" & N(h) & """ fill=""white""/>")
        For Each e In entities
            Dim colour As String = If(e.ColorIndex >= 1 AndAlso e.ColorIndex <= 6, {"red", "gold", "green", "darkcyan", "blue", "magenta"}(e.ColorIndex - 1), "black")
            Dim stroke As String = " fill=""none"" stroke=""" & colour & """ stroke-width=""1.5"" vector-effect=""non-scaling-stroke""/>"
            Select Case True
                Case TypeOf e Is Line
                    Dim l As Line = CType(e, Line)
                    sb.AppendLine("<path d=""M " & N(l.StartPoint.X) & " " & N(-l.StartPoint.Y) & " L " & N(l.EndPoint.X) & " " & N(-l.EndPoint.Y) & """" & stroke)
                Case TypeOf e Is Arc
                    Dim a As Arc = CType(e, Arc)
                    sb.AppendLine("<path d=""M " & N(a.StartPoint.X) & " " & N(-a.StartPoint.Y) & SvgArc(a.StartPoint, a.EndPoint, a.Radius, a.TotalAngle > Math.PI, a.Normal.Z >= 0) & """" & stroke)
                Case TypeOf e Is Circle
                    Dim c As Circle = CType(e, Circle)
                    sb.AppendLine("<circle cx=""" & N(c.Center.X) & """ cy=""" & N(-c.Center.Y) & """ r=""" & N(c.Radius) & """" & stroke)
                Case TypeOf e Is Polyline
                    Dim pl As Polyline = CType(e, Polyline)
                    Dim d As New StringBuilder("M " & N(pl.GetPoint3dAt(0).X) & " " & N(-pl.GetPoint3dAt(0).Y))
                    For i As Integer = 0 To pl.NumberOfSegments - 1
                        Dim a As Point3d = pl.GetPoint3dAt(i), b As Point3d = pl.GetPoint3dAt((i + 1) Mod pl.NumberOfVertices)
                        Dim bulge As Double = pl.GetBulgeAt(i)
                        If bulge = 0 Then
                            d.Append(" L " & N(b.X) & " " & N(-b.Y))
                        Else
                            Dim radius As Double = a.DistanceTo(b) * (1 + bulge * bulge) / (4 * Math.Abs(bulge))
                            d.Append(SvgArc(a, b, radius, Math.Abs(bulge) > 1, (bulge > 0) = (pl.Normal.Z >= 0)))
                        End If
                    Next
                    sb.AppendLine("<path d=""" & d.ToString() & If(pl.Closed, " Z", "") & """" & stroke)
                Case TypeOf e Is DBPoint
                    Dim q As Point3d = CType(e, DBPoint).Position
                    sb.AppendLine("<circle cx=""" & N(q.X) & """ cy=""" & N(-q.Y) & """ r=""" & N(dot) & """ fill=""" & colour & """/>")
                Case TypeOf e Is DBText
                    Dim t As DBText = CType(e, DBText)
                    Dim q As Point3d = If(t.HorizontalMode = TextHorizontalMode.TextLeft AndAlso t.VerticalMode = TextVerticalMode.TextBase, t.Position, t.AlignmentPoint)
                    Dim anchor As String = If(t.HorizontalMode = TextHorizontalMode.TextCenter OrElse t.HorizontalMode = TextHorizontalMode.TextMid, "middle", If(t.HorizontalMode = TextHorizontalMode.TextRight, "end", "start"))
                    sb.AppendLine("<text x=""" & N(q.X) & """ y=""" & N(-q.Y) & """ font-size=""" & N(t.Height) & """ font-family=""sans-serif"" text-anchor=""" & anchor & """ fill=""" & colour & """" &
                                  If(t.Rotation = 0, "", " transform=""rotate(" & Deg(-t.Rotation) & " " & N(q.X) & " " & N(-q.Y) & ")""") & ">" & Net.WebUtility.HtmlEncode(t.TextString) & "</text>")
            End Select
        Next
        sb.AppendLine("</svg>")
        Return sb.ToString()
    End Function

#End Region

End Class
