' Stands in for AutoCAD's command line (the host): dotnet run --project stubs/AcadConsole -- script.scr [--svg out.svg]
' starts a session with the plug-ins loaded, runs the script and prints its transcript.
Imports System.IO

Module Program
    Function Main(args As String()) As Integer
        Dim svgIndex As Integer = Array.FindIndex(args, Function(a) a = "--svg")
        Dim scripts As String() = args.Where(Function(a, i) i <> svgIndex AndAlso i <> svgIndex + 1 OrElse svgIndex < 0).ToArray()
        If scripts.Length <> 1 OrElse (svgIndex >= 0 AndAlso svgIndex = args.Length - 1) Then
            Console.Error.WriteLine("usage: AcadConsole script.scr [--svg out.svg]")
            Return 2
        End If
        Dim host As New Host()
        Console.Write(host.Run(File.ReadAllText(scripts(0))))
        If svgIndex >= 0 Then
            File.WriteAllText(args(svgIndex + 1), host.Svg())
            Console.WriteLine("Wrote " & args(svgIndex + 1))
        End If
        Return 0
    End Function
End Module
