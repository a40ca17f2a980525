' Example console for the geometry library: fillets two lines given on the command line.
' Usage: dotnet run --project examples/FilletExample -- x1,y1 x2,y2 x3,y3 x4,y4 R
'   line 1 runs x1,y1 -> x2,y2 and line 2 x3,y3 -> x4,y4 (they must cross or touch); R is the fillet radius.
'   The three points for Arc3Points are line 1's start, line 1's end and line 2's end.
' Example: dotnet run --project examples/FilletExample -- 0,0 10,0 0,0 0,10 2
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Cytetix.Ces_Geometrie

Module Program
    Function Pt(s As String) As Point3d
        Dim v = s.Split(","c).Select(Function(x) Double.Parse(x, CultureInfo.InvariantCulture)).ToArray()
        Return New Point3d(v(0), v(1), 0)
    End Function

    Function Fmt(p As Point3d) As String
        Return String.Format(CultureInfo.InvariantCulture, "({0:0.####}, {1:0.####})", Math.Round(p.X, 4) + 0.0, Math.Round(p.Y, 4) + 0.0)
    End Function

    Function Describe(a As Arc) As String
        If a Is Nothing Then Return "Nothing"
        Return String.Format(CultureInfo.InvariantCulture, "centre {0} radius {1:0.####} angles {2:0.##} to {3:0.##} deg, from {4} to {5}",
                             Fmt(a.Center), a.Radius, a.StartAngle * 180 / Math.PI, a.EndAngle * 180 / Math.PI, Fmt(a.StartPoint), Fmt(a.EndPoint))
    End Function

    Function Main(args As String()) As Integer
        If args.Length <> 5 Then Console.WriteLine("Usage: FilletExample x1,y1 x2,y2 x3,y3 x4,y4 R") : Return 1
        Application.DocumentManager.MdiActiveDocument = New Document(New Database()) ' alerts print on the console
        Dim l1 As New Line(Pt(args(0)), Pt(args(1))), l2 As New Line(Pt(args(2)), Pt(args(3)))
        Dim r = Double.Parse(args(4), CultureInfo.InvariantCulture)

        Dim a3 = Ces_Arc.Arc3Points(l1.StartPoint, l1.EndPoint, l2.EndPoint)
        Console.WriteLine("Arc3Points: " & Describe(a3))
        Console.WriteLine("MakeArc (same centre, radius R): " & Describe(Ces_Arc.MakeArc(a3.Center, l1.StartPoint, l2.EndPoint, r)))

        Dim fillet = Ces_Fillet.Ces_GetFillet(l1, l2, r)
        Console.WriteLine("Fillet: " & Describe(fillet))
        If fillet Is Nothing Then Return 2
        Console.WriteLine("Trimmed line 1: " & Fmt(l1.StartPoint) & " - " & Fmt(l1.EndPoint))
        Console.WriteLine("Trimmed line 2: " & Fmt(l2.StartPoint) & " - " & Fmt(l2.EndPoint))
        Console.WriteLine("Line ends on the fillet: " & Ces_Curve.IsPointOnCurve(fillet, l1.StartPoint) & ", " & Ces_Curve.IsPointOnCurve(fillet, l2.StartPoint))
        Return 0
    End Function
End Module
