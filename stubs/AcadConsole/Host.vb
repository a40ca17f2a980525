' Stands in for AutoCAD's command line (the host): loads the plug-in assemblies and registers their
' CommandMethod and LispFunction methods as NETLOAD does, then runs a script typed as a user would:
' one line a command or an answer to the last prompt (see shared/acad-standin.md, "The console's script").
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Partial Public Class Host
    Public Shared ReadOnly PlugIns As String() = {"CytetixCesGeometrie.dll", "CytetixApplication.dll"}
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' A command by its global name and by "group.name"; a LISP function by its name.
    Public ReadOnly Property Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property LispFunctions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Document As Document
    Private ReadOnly _instances As New Dictionary(Of Type, Object)
    Private _lines As New Queue(Of String)
    Private _out As TextWriter = TextWriter.Null

    ' A new session: an empty drawing made active, and the plug-ins (by default those next to the console) loaded.
    Public Sub New(Optional assemblyPaths As IEnumerable(Of String) = Nothing)
        Document = New Document(New Database())
        Application.DocumentManager.MdiActiveDocument = Document
        HostApplicationServices.WorkingDatabase = Document.Database
        Application.SystemVariables.Clear()
        ' Each prompt the plug-in shows takes the next script line that is not a comment as its
        ' answer, so a command's answers must follow it line by line. AutoCAD waits for the user
        ' to type instead.
        Document.Editor.Input = Function(prompt) NextLine()
        Dim folder As String = Path.GetDirectoryName(GetType(Host).Assembly.Location)
        For Each p In If(assemblyPaths, PlugIns.Select(Function(n) Path.Combine(folder, n)))
            NetLoad(p)
        Next
    End Sub

    ' What the last LISP call returned (Nothing for nil).
    Public Property LastResult As Object

    Public ReadOnly Property Database As Database
        Get
            Return Document.Database
        End Get
    End Property

    Public Sub NetLoad(assemblyPath As String)
        Const All As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        For Each t In Assembly.LoadFrom(assemblyPath).GetTypes()
            For Each m In t.GetMethods(All)
                For Each c In m.GetCustomAttributes(Of CommandMethodAttribute)()
                    Commands(c.GlobalName) = m
                    If Not String.IsNullOrEmpty(c.GroupName) Then
                        Commands(c.GroupName & "." & c.GlobalName) = m
                    End If
                Next
                For Each l In m.GetCustomAttributes(Of LispFunctionAttribute)()
                    LispFunctions(l.GlobalName) = m
                Next
            Next
        Next
    End Sub

    ' Runs a script and gives its transcript: each command echoed after "Command: ", the prompts with
    ' the answers read, messages, alerts and listings. The script ends with a listing unless its last
    ' command was LIST.
    Public Function Run(script As String) As String
        _lines = New Queue(Of String)(script.Replace(ControlChars.Cr, "").Split(ControlChars.Lf))
        _out = New StringWriter(Inv)
        Document.Editor.Output = _out
        Dim listed As Boolean = False
        Do
            Dim line As String = NextLine()
            If line Is Nothing Then Exit Do
            line = line.Trim()
            If line = "" Then Continue Do
            While line.StartsWith("(") AndAlso line.Count(Function(c) c = "("c) > line.Count(Function(c) c = ")"c) AndAlso _lines.Count > 0
                line &= " " & NextLine().Trim()
            End While
            _out.WriteLine("Command: " & line)
            Dim words As String() = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim name As String = words(0).ToUpperInvariant()
            listed = name = "LIST"
            Try
                If line.StartsWith("(") Then
                    CallLisp(line)
                ElseIf name = "LINE" Then
                    Dim a, b As Point3d
                    ' AutoCAD's LINE keeps asking for further points until Enter and draws one
                    ' line per segment. This one takes exactly two points on the command line and
                    ' draws a single Line; any other word count is a FormatException.
                    If words.Length <> 3 OrElse Not Editor.ParsePoint(words(1), a) OrElse Not Editor.ParsePoint(words(2), b) Then Throw New FormatException("LINE x,y x,y")
                    Append(New Line(a, b))
                ElseIf name = "PLINE" Then
                    ' AutoCAD's PLINE asks for its vertices one prompt at a time. Here they all
                    ' come on the command line, with an optional third value per vertex as that
                    ' vertex's bulge. Widths are always 0.
                    Append(MakePolyline(words.Skip(1)))
                ElseIf name = "LIST" Then
                    _out.Write(Listing())
                ElseIf name = "SVG" AndAlso words.Length = 2 Then
                    File.WriteAllText(words(1), Svg())
                    _out.WriteLine("Wrote " & words(1))
                ElseIf Commands.ContainsKey(name) Then
                    Invoke(Commands(name), Array.Empty(Of Object)())
                Else
                    _out.WriteLine("Unknown command """ & name & """.  Press F1 for help.")
                End If
            Catch ex As TargetInvocationException
                _out.WriteLine("** Unhandled " & ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
            Catch ex As System.Exception
                _out.WriteLine("** " & ex.GetType().Name & ": " & ex.Message)
            End Try
        Loop
        If Not listed Then _out.Write(Listing())
        Return _out.ToString()
    End Function

    ' The next line of the script that is not a comment, untrimmed; Nothing at its end.
    Private Function NextLine() As String
        While _lines.Count > 0
            Dim line As String = _lines.Dequeue()
            If Not line.TrimStart().StartsWith(";") Then Return line
        End While
        Return Nothing
    End Function

    ' An instance method gets one instance of its class, made at its first call.
    Private Function Invoke(m As MethodInfo, args As Object()) As Object
        Dim target As Object = Nothing
        If Not m.IsStatic AndAlso Not _instances.TryGetValue(m.DeclaringType, target) Then
            target = Activator.CreateInstance(m.DeclaringType)
            _instances.Add(m.DeclaringType, target)
        End If
        Return m.Invoke(target, args)
    End Function

    Private Sub Append(e As Entity)
        Using t As Transaction = Database.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = CType(t.GetObject(Database.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), BlockTableRecord)
            space.AppendEntity(e)
            t.AddNewlyCreatedDBObject(e, True)
            t.Commit()
        End Using
        _out.WriteLine(Name(e.ObjectId))
    End Sub

    ' PLINE x,y[,bulge] ... [CLOSE]
    Private Shared Function MakePolyline(words As IEnumerable(Of String)) As Polyline
        Dim pl As New Polyline()
        For Each w In words
            If w.Equals("CLOSE", StringComparison.OrdinalIgnoreCase) OrElse w.Equals("C", StringComparison.OrdinalIgnoreCase) Then
                pl.Closed = True
                Continue For
            End If
            Dim v As Double() = w.Split(","c).Select(Function(s) Double.Parse(s, NumberStyles.Float, Inv)).ToArray()
            If v.Length < 2 OrElse v.Length > 3 Then Throw New FormatException("PLINE x,y[,bulge] ... [CLOSE]")
            pl.AddVertexAt(pl.NumberOfVertices, New Point2d(v(0), v(1)), If(v.Length = 3, v(2), 0), 0, 0)
        Next
        Return pl
    End Function

#Region "LISP"

    Private Shared ReadOnly TokenPattern As New Regex("""(?:[^""\\]|\\.)*""|[()']|[^\s()']+")
    Private _tokens As List(Of String)
    Private _at As Integer

    ' (name arg ...): the arguments become a ResultBuffer, the value returned is printed as a LISP list.
    Private Sub CallLisp(line As String)
        _tokens = TokenPattern.Matches(line).Select(Function(m) m.Value).ToList()
        _at = 1
        Dim name As String = If(_tokens.Count > 1, _tokens(1), "")
        Dim method As MethodInfo = Nothing
        If Not LispFunctions.TryGetValue(name, method) Then
            _out.WriteLine("; error: no function definition: " & name.ToUpperInvariant())
            Return
        End If
        _at = 2
        Dim args As New ResultBuffer()
        ' Unlike AutoLISP, the arguments are read as data and never evaluated. A nested call such
        ' as (+ 1 2) or a bare symbol reaches Scalar, which throws "bad argument: +", and Run
        ' prints that as "** FormatException". A leading quote is simply skipped.
        While _at < _tokens.Count AndAlso _tokens(_at) <> ")"
            For Each v In ReadItem()
                args.Add(v)
            Next
        End While
        Dim result As Object
        Try
            result = Invoke(method, {args})
            LastResult = result
        Catch ex As TargetInvocationException
            _out.WriteLine("; error: " & ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
            Return
        End Try
        If TypeOf result Is ResultBuffer Then
            Dim values As TypedValue() = CType(result, ResultBuffer).AsArray()
            Dim text As String = LispText(values)
            Dim top As Integer = 0, depth As Integer = 0
            For Each v In values
                If depth = 0 AndAlso v.TypeCode <> LispDataType.ListEnd AndAlso v.TypeCode <> LispDataType.DottedPair Then top += 1
                depth += If(v.TypeCode = LispDataType.ListBegin, 1, If(v.TypeCode = LispDataType.ListEnd OrElse v.TypeCode = LispDataType.DottedPair, -1, 0))
            Next
            _out.WriteLine(If(top > 1, "(" & text & ")", If(text = "", "nil", text)))
        Else
            _out.WriteLine(Atom(result))
        End If
    End Sub

    ' One item: a list (5016 ... 5017, or 5018 when dotted), a point of three numbers (5009), a string,
    ' an integer (5010), a real (5001), nil, T, (ent x y) an entity, (fence x1 y1 x2 y2 ...) a selection.
    Private Function ReadItem() As List(Of TypedValue)
        Dim token As String = _tokens(_at)
        _at += 1
        If token = "'" Then Return ReadItem()
        If token.StartsWith("""") Then Return New List(Of TypedValue) From {New TypedValue(LispDataType.Text, Regex.Unescape(token.Substring(1, token.Length - 2)))}
        If token <> "(" Then Return New List(Of TypedValue) From {Scalar(token)}
        Dim head As String = If(_at < _tokens.Count, _tokens(_at).ToLowerInvariant(), "")
        ' AutoLISP has no ent or fence function. Here (ent x y) becomes the entity the editor
        ' picks at that point, and (fence x1 y1 ...) becomes the curves that fence crosses. A
        ' trailing odd number is dropped by the integer halving.
        If head = "ent" OrElse head = "fence" Then
            _at += 1
            Dim numbers As New List(Of Double)
            While _tokens(_at) <> ")"
                numbers.Add(Double.Parse(_tokens(_at), NumberStyles.Float, Inv))
                _at += 1
            End While
            _at += 1
            Dim points As List(Of Point3d) = Enumerable.Range(0, numbers.Count \ 2).Select(Function(i) New Point3d(numbers(2 * i), numbers(2 * i + 1), 0)).ToList()
            If head = "ent" Then Return New List(Of TypedValue) From {New TypedValue(LispDataType.ObjectId, Document.Editor.Pick(points(0)))}
            Return New List(Of TypedValue) From {New TypedValue(LispDataType.SelectionSet, Fence(points))}
        End If
        If head = "list" Then _at += 1
        Dim items As New List(Of List(Of TypedValue))
        Dim dotted As Boolean = False
        While _tokens(_at) <> ")"
            If _tokens(_at) = "." Then
                dotted = True
                _at += 1
            End If
            items.Add(ReadItem())
        End While
        _at += 1
        If Not dotted AndAlso items.Count = 3 AndAlso items.All(Function(i) i.Count = 1 AndAlso (i(0).TypeCode = LispDataType.Double OrElse i(0).TypeCode = LispDataType.Int32)) Then
            Dim c As Double() = items.Select(Function(i) Convert.ToDouble(i(0).Value, Inv)).ToArray()
            Return New List(Of TypedValue) From {New TypedValue(LispDataType.Point3d, New Point3d(c(0), c(1), c(2)))}
        End If
        Dim list As New List(Of TypedValue) From {New TypedValue(LispDataType.ListBegin)}
        For Each i In items
            list.AddRange(i)
        Next
        list.Add(New TypedValue(If(dotted, LispDataType.DottedPair, LispDataType.ListEnd)))
        Return list
    End Function

    Private Shared Function Scalar(token As String) As TypedValue
        Dim i As Integer, d As Double
        If Integer.TryParse(token, NumberStyles.AllowLeadingSign, Inv, i) Then Return New TypedValue(LispDataType.Int32, i)
        If Double.TryParse(token, NumberStyles.Float, Inv, d) Then Return New TypedValue(LispDataType.Double, d)
        If token.Equals("nil", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(LispDataType.Nil)
        If token.Equals("T", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(LispDataType.T_atom)
        Throw New FormatException("bad argument: " & token)
    End Function

    ' The model space curves a fence crosses, in the order it crosses them.
    Private Function Fence(points As List(Of Point3d)) As SelectionSet
        Dim hits As New List(Of KeyValuePair(Of Double, ObjectId))
        Dim along As Double = 0
        For i As Integer = 0 To points.Count - 2
            Dim segment As New Line(points(i), points(i + 1))
            For Each c In Database.ModelSpaceEntities.OfType(Of Curve)()
                Dim found As New Point3dCollection()
                c.IntersectWith(segment, Intersect.OnBothOperands, found, IntPtr.Zero, IntPtr.Zero)
                For Each p As Point3d In found
                    hits.Add(New KeyValuePair(Of Double, ObjectId)(along + points(i).DistanceTo(p), c.ObjectId))
                Next
            Next
            along += segment.Length
        Next
        Return New SelectionSet(hits.OrderBy(Function(h) h.Key).Select(Function(h) h.Value).Distinct().Select(Function(id) CType(New FenceSelectedObject(id), SelectedObject)))
    End Function

    Private Shared Function LispText(values As IEnumerable(Of TypedValue)) As String
        Dim sb As New StringBuilder()
        Dim lastAtom As Integer = 0
        For Each v In values
            If v.TypeCode = LispDataType.ListEnd OrElse v.TypeCode = LispDataType.DottedPair Then
                If v.TypeCode = LispDataType.DottedPair Then sb.Insert(lastAtom, ". ")
                sb.Append(")")
                Continue For
            End If
            If sb.Length > 0 AndAlso sb(sb.Length - 1) <> "("c Then sb.Append(" ")
            lastAtom = sb.Length
            Select Case v.TypeCode
                Case LispDataType.ListBegin : sb.Append("(")
                Case LispDataType.Nil : sb.Append("nil")
                Case LispDataType.T_atom : sb.Append("T")
                Case Else : sb.Append(Atom(v.Value))
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Shared Function Atom(value As Object) As String
        Select Case True
            Case value Is Nothing : Return "nil"
            Case TypeOf value Is Boolean : Return If(CBool(value), "T", "nil")
            Case TypeOf value Is String : Return """" & CStr(value).Replace("\", "\\").Replace("""", "\""") & """"
            Case TypeOf value Is Double : Return Math.Round(CDbl(value), 4).ToString("0.0###", Inv)
            Case TypeOf value Is Point3d
                Dim p As Point3d = CType(value, Point3d)
                Return "(" & Atom(p.X) & " " & Atom(p.Y) & " " & Atom(p.Z) & ")"
            Case TypeOf value Is ObjectId : Return Name(CType(value, ObjectId))
            ' AutoLISP prints a selection set as "<Selection set: n>" with a count-like number.
            ' Here it lists the names of the entities it holds instead, in the set's order.
            Case TypeOf value Is SelectionSet : Return "<Selection set: " & String.Join(" ", CType(value, SelectionSet).GetObjectIds().Select(AddressOf Name)) & ">"
            Case Else : Return Convert.ToString(value, Inv)
        End Select
    End Function

    Public Shared Function Name(id As ObjectId) As String
        ' AutoLISP prints an entity as "<Entity name: ...>" with a hexadecimal number. Here the
        ' id's Value is concatenated as it stands, without "name:".
        Return "<Entity " & id.Value & ">"
    End Function

#End Region

End Class
