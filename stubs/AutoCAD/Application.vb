' Stand-in for AutoCAD's host side (part of the AutoCAD stand-in): Autodesk.AutoCAD.Runtime,
' .ApplicationServices, .EditorInput, .GraphicsInterface, .Colors and .Internal. The editor takes its
' answers from Editor.Input and writes prompts, messages and alerts to Editor.Output; the host
' console (stubs/AcadConsole) sets both.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.Runtime

    Public Enum ErrorStatus
        OK = 0
        NotApplicable = 3
        InvalidInput = 5
        NullObjectId = 26
        InvalidExtents = 62
        NotOpenForWrite = 82
        NoIntersections = 132
    End Enum

    ' The type codes of a ResultBuffer's values that AutoLISP exchanges.
    Public Enum LispDataType
        [Double] = 5001
        Angle = 5004
        Text = 5005
        ObjectId = 5006
        SelectionSet = 5007
        Point3d = 5009
        Int32 = 5010
        ListBegin = 5016
        ListEnd = 5017
        DottedPair = 5018
        Nil = 5019
        T_atom = 5021
    End Enum

    Public Class Exception
        Inherits System.Exception

        Public ReadOnly Property ErrorStatus As ErrorStatus

        Public Sub New(errorStatus As ErrorStatus)
            MyBase.New("e" & errorStatus.ToString())
            Me.ErrorStatus = errorStatus
        End Sub
    End Class

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPerspective = 8
        NoMultiple = 16
        NoTileMode = 32
        NoPaperSpace = 64
        Session = 2097152
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GroupName As String
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub

        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class LispFunctionAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Colors
End Namespace

Namespace Autodesk.AutoCAD.Internal
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Writes the message as a "** Alert: " line to the active document's editor output instead
        ''' of opening a modal alert box as AutoCAD does, so a script run never waits for the user
        ''' to dismiss it.
        ''' </summary>
        Public Shared Sub ShowAlertDialog(message As String)
            DocumentManager.MdiActiveDocument.Editor.Output.WriteLine("** Alert: " & message)
        End Sub

        ''' <summary>
        ''' Stores any name and value without checking them, unlike AutoCAD, which throws for an
        ''' unknown system variable or a value of the wrong type.
        ''' </summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            SystemVariables(name) = value
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Public Sub New(database As Database)
            Me.Database = database
            Editor = New EditorInput.Editor(Me)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public MustInherit Class Drawable
    End Class

    Public Class WorldGeometry
        Private ReadOnly _transforms As New Stack(Of Matrix3d)

        ' What was drawn, each copy under the transforms pushed at the time.
        Public ReadOnly Property Drawn As New List(Of Entity)

        Public Function PushModelTransform(matrix As Matrix3d) As Boolean
            _transforms.Push(If(_transforms.Count = 0, matrix, _transforms.Peek() * matrix))
            Return True
        End Function

        Public Function PopModelTransform() As Boolean
            _transforms.Pop()
            Return True
        End Function

        ''' <summary>
        ''' Keeps a copy of the entity in Drawn instead of displaying it, and accepts only an Entity
        ''' (any other Drawable fails the cast), unlike AutoCAD, which renders any Drawable.
        ''' </summary>
        Public Function Draw(value As Drawable) As Boolean
            Dim entity As Entity = CType(value, Entity)
            Drawn.Add(If(_transforms.Count = 0, CType(entity.Clone(), Entity), entity.GetTransformedCopy(_transforms.Peek())))
            Return True
        End Function
    End Class

    Public Class WorldDraw
        Public ReadOnly Property Geometry As New WorldGeometry
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        Cancel = -5002
        [Error] = -5001
        Keyword = -5005
        None = 5000
        Modeless = 5027
        Other = 5028
        OK = 5100
    End Enum

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    Public Class PromptOptions
        Public Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptOptions

        Public Property AllowZero As Boolean = True
        Public Property AllowNegative As Boolean = True
        Public Property AllowNone As Boolean

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult

        Public Property Value As Double
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult

        Public Property ObjectId As ObjectId
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Public Property Value As Point3d
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId

        Public Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class FenceSelectedObject
        Inherits SelectedObject

        Public Sub New(id As ObjectId)
            MyBase.New(id)
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of SelectedObject)

        Public Sub New(items As IEnumerable(Of SelectedObject))
            _items.AddRange(items)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return _items.Select(Function(o) o.ObjectId).ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class JigPrompts
        Private ReadOnly _point As PromptPointResult

        Friend Sub New(point As PromptPointResult)
            _point = point
        End Sub

        ''' <summary>
        ''' Ignores the message and hands back the point already read by Drag, unlike AutoCAD, where
        ''' the message is shown as the prompt and each call samples the current cursor position.
        ''' </summary>
        Public Function AcquirePoint(message As String) As PromptPointResult
            Return _point
        End Function
    End Class

    Public MustInherit Class DrawJig
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected MustOverride Function WorldDraw(draw As WorldDraw) As Boolean

        Friend Function RunSampler(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function

        Friend Function RunWorldDraw(draw As WorldDraw) As Boolean
            Return WorldDraw(draw)
        End Function
    End Class

    ' Reads each answer from Input (a line as typed: a number, a point "x,y[,z]", "" for Enter,
    ' "*Cancel*" for Esc; Nothing when the script has no more) and writes to Output.
    Public Class Editor
        Private ReadOnly _document As ApplicationServices.Document

        Public Property Input As Func(Of String, String) = Function(prompt) Nothing
        Public Property Output As IO.TextWriter = Console.Out
        ' A pick takes the nearest entity within this distance of the point given.
        Public Property PickDistance As Double = 0.5
        ' The preview drawn by the last Drag, for the host to show.
        Public Property LastDrag As WorldDraw

        Friend Sub New(document As ApplicationServices.Document)
            _document = document
        End Sub

        Public ReadOnly Property Document As ApplicationServices.Document
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property CurrentUserCoordinateSystem As Matrix3d
            Get
                ' Always the identity matrix in this stub, unlike AutoCAD, which returns the
                ' current user coordinate system.
                Return Matrix3d.Identity
            End Get
        End Property

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Output.Write(String.Format(message, parameter))
        End Sub

        ' Prompts, then gives the answer, or Nothing for Esc or the end of the script.
        Private Function Ask(prompt As String) As String
            Output.Write(prompt.Replace(ControlChars.Lf, ""))
            Dim answer As String = Input(prompt)
            Output.WriteLine(If(answer, "*Cancel*"))
            If answer Is Nothing OrElse answer.Trim().Equals("*Cancel*", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return answer.Trim()
        End Function

        Public Shared Function ParsePoint(text As String, ByRef point As Point3d) As Boolean
            Dim parts As String() = text.Split(","c)
            Dim values As New List(Of Double)
            For Each p In parts
                Dim v As Double
                If Not Double.TryParse(p, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then Return False
                values.Add(v)
            Next
            If values.Count < 2 OrElse values.Count > 3 Then Return False
            point = New Point3d(values(0), values(1), If(values.Count = 3, values(2), 0))
            Return True
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Do
                Dim answer As String = Ask(options.Message)
                If answer Is Nothing Then Return New PromptDoubleResult With {.Status = PromptStatus.Cancel}
                If answer = "" Then
                    If options.AllowNone Then Return New PromptDoubleResult With {.Status = PromptStatus.None}
                    Continue Do
                End If
                Dim v As Double
                If Not Double.TryParse(answer, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
                    Output.WriteLine("Requires numeric distance or two points.")
                ElseIf v = 0 AndAlso Not options.AllowZero Then
                    Output.WriteLine("Value must be nonzero.")
                ElseIf v < 0 AndAlso Not options.AllowNegative Then
                    Output.WriteLine("Value must be positive.")
                Else
                    Return New PromptDoubleResult With {.Status = PromptStatus.OK, .Value = v}
                End If
            Loop
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim answer As String = Ask(options.Message)
                If answer Is Nothing Then Return New PromptEntityResult With {.Status = PromptStatus.Cancel}
                Dim p As Point3d
                If answer = "" Then Return New PromptEntityResult With {.Status = PromptStatus.None}
                If Not ParsePoint(answer, p) Then
                    Output.WriteLine("Invalid point.")
                    Continue Do
                End If
                Dim id As ObjectId = Pick(p)
                If id.IsNull Then
                    Output.WriteLine("Nothing selected.")
                    Continue Do
                End If
                Return New PromptEntityResult With {.Status = PromptStatus.OK, .ObjectId = id}
            Loop
        End Function

        ' The model space entity nearest the point within PickDistance, as a pick box finds it.
        Public Function Pick(p As Point3d) As ObjectId
            Dim best As ObjectId = ObjectId.Null
            Dim bestDistance As Double = PickDistance
            For Each e In _document.Database.ModelSpaceEntities
                Dim d As Double
                If TypeOf e Is Curve Then
                    d = CType(e, Curve).GetClosestPointTo(p, False).DistanceTo(p)
                ElseIf TypeOf e Is DBPoint Then
                    d = CType(e, DBPoint).Position.DistanceTo(p)
                Else
                    Continue For
                End If
                If d <= bestDistance Then
                    bestDistance = d
                    best = e.ObjectId
                End If
            Next
            Return best
        End Function

        ' The next answer is the cursor point: the jig samples it and, on OK, draws at it.
        Public Function Drag(jig As DrawJig) As PromptResult
            Do
                ' The prompt is fixed here, whereas in AutoCAD the jig supplies it through
                ' AcquirePoint.
                Dim answer As String = Ask("Point d'insertion : ")
                If answer Is Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Cancel}
                Dim p As Point3d
                If Not ParsePoint(answer, p) Then
                    Output.WriteLine("Invalid point.")
                    Continue Do
                End If
                Dim result As New PromptPointResult With {.Status = PromptStatus.OK, .Value = p}
                ' Samples once and draws once at the typed point, unlike AutoCAD, which calls the
                ' sampler and WorldDraw again each time the cursor moves until a point is picked
                ' or the drag is cancelled.
                jig.RunSampler(New JigPrompts(result))
                LastDrag = New WorldDraw
                jig.RunWorldDraw(LastDrag)
                Return result
            Loop
        End Function
    End Class

End Namespace
