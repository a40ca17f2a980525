' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace (part of the AutoCAD stand-in):
' the drawing database, its transactions and the entities the plug-in uses. The curve algorithms
' (intersections, offsets, distances, split and join) are in Curves.vb.
Imports Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Enum SegmentType
        Line = 0
        Arc = 1
        Coincident = 2
        Point = 3
        Empty = 4
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
        CustomDefined = 2
    End Enum

    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend ReadOnly Handle As Long

        Friend Sub New(target As DBObject, handle As Long)
            Me.Target = target
            Me.Handle = handle
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Handle = 0
            End Get
        End Property

        Public ReadOnly Property Value As Long
            Get
                Return Handle
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso CType(obj, ObjectId).Handle = Handle
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Handle.GetHashCode()
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle <> b.Handle
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & Handle & ")"
        End Function
    End Structure

    Public MustInherit Class DBObject
        Inherits Drawable
        Implements IDisposable

        Private _id As ObjectId
        Private _database As Database

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Friend Sub SetId(db As Database, id As ObjectId)
            _database = db
            _id = id
        End Sub

        ' A copy that is not in the database; lists and nested objects are copied too.
        Public Overridable Function Clone() As Object
            Dim copy As DBObject = CType(MemberwiseClone(), DBObject)
            copy._id = ObjectId.Null
            copy._database = Nothing
            copy.CopyState()
            Return copy
        End Function

        ' Gives a fresh copy of any list the object holds, so that a clone shares nothing.
        Protected Overridable Sub CopyState()
        End Sub

        ' Puts back the state of a clone taken when the object was opened (a transaction's undo).
        Friend Sub RestoreFrom(saved As DBObject)
            Dim t As Type = Me.GetType()
            While t IsNot GetType(DBObject)
                For Each f In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(saved))
                Next
                t = t.BaseType
            End While
        End Sub

        ''' <summary>
        ''' The body is empty because objects here carry no open mode, so nothing changes; in
        ''' AutoCAD this switches an object opened for read to open for write.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Public Property ColorIndex As Integer = 256

        ''' <summary>
        ''' The body is empty, so ColorIndex keeps its default of 256 and no other property is set;
        ''' in AutoCAD this copies the database's current layer, color, linetype and similar
        ''' settings onto the entity.
        ''' </summary>
        Public Sub SetDatabaseDefaults()
        End Sub

        Public MustOverride Sub TransformBy(transform As Matrix3d)

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidExtents)
            End Get
        End Property

        Public Function GetTransformedCopy(transform As Matrix3d) As Entity
            Dim copy As Entity = CType(Clone(), Entity)
            copy.TransformBy(transform)
            Return copy
        End Function

        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
    End Class

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

#Region "Entities other than curves"

    Public Class DBPoint
        Inherits Entity

        Public Property Position As Point3d

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(Position, Position)
            End Get
        End Property
    End Class

    Public Class DBText
        Inherits Entity

        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 0.2
        Public Property TextString As String = ""
        Public Property Rotation As Double
        Public Property HorizontalMode As TextHorizontalMode
        Public Property VerticalMode As TextVerticalMode
        Public Property TextStyleId As ObjectId

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            AlignmentPoint = AlignmentPoint.TransformBy(transform)
        End Sub

        ' The box a text of this height would roughly fill, taking each character as wide as high.
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim p As Point3d = If(HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase, Position, AlignmentPoint)
                Dim w As Double = Height * TextString.Length
                Dim x0 As Double = p.X - If(HorizontalMode = TextHorizontalMode.TextCenter, w / 2, If(HorizontalMode = TextHorizontalMode.TextRight, w, 0))
                Dim y0 As Double = p.Y - If(VerticalMode = TextVerticalMode.TextTop, Height, If(VerticalMode = TextVerticalMode.TextVerticalMid, Height / 2, 0))
                Return New Extents3d(New Point3d(x0, y0, p.Z), New Point3d(x0 + w, y0 + Height, p.Z))
            End Get
        End Property
    End Class

    Public Class Hatch
        Inherits Entity

        Public Property Associative As Boolean
        Public Property PatternScale As Double = 1
        Public ReadOnly Property PatternType As HatchPatternType
        Public ReadOnly Property PatternName As String = ""
        Public ReadOnly Property Loops As New List(Of ObjectId)

        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            _PatternType = patternType
            _PatternName = patternName
        End Sub

        ''' <summary>
        ''' loopType is ignored and the ids are only appended to Loops, which GeometricExtents then
        ''' reads; AutoCAD records the loop type and builds the boundary from these objects.
        ''' </summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            For Each id As ObjectId In dbObjIds
                Loops.Add(id)
            Next
        End Sub

        ''' <summary>
        ''' The body is empty, so no pattern lines are computed; in AutoCAD this evaluates the hatch
        ''' pattern within its loops.
        ''' </summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub

        Protected Overrides Sub CopyState()
            _Loops = New List(Of ObjectId)(_Loops)
        End Sub

        ' An associative hatch follows its boundary, so it has nothing of its own to move.
        Public Overrides Sub TransformBy(transform As Matrix3d)
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim first As Boolean = True
                Dim box As Extents3d
                For Each id In Loops
                    Dim e As Extents3d = CType(id.Target, Entity).GeometricExtents
                    If first Then box = e : first = False Else box.AddExtents(e)
                Next
                Return box
            End Get
        End Property
    End Class

#End Region

#Region "Curves: their data (the algorithms are in Curves.vb)"

    Partial Public MustInherit Class Curve
        Inherits Entity

        Public MustOverride Property StartPoint As Point3d
        Public MustOverride Property EndPoint As Point3d
    End Class

    Partial Public Class Line
        Inherits Curve

        Private _start, _end As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _start = pointer1
            _end = pointer2
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return _start
            End Get
            Set(value As Point3d)
                _start = value
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return _end
            End Get
            Set(value As Point3d)
                _end = value
            End Set
        End Property

        Public ReadOnly Property Delta As Vector3d
            Get
                Return _end - _start
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _start.DistanceTo(_end)
            End Get
        End Property

        ' The direction on the XY plane, in [0, 2pi).
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(_end.Y - _start.Y, _end.X - _start.X)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property

        ''' <summary>
        ''' Always the Z axis, read-only, and ignored by TransformBy; in AutoCAD a line's normal can
        ''' be set and changes when the line is transformed.
        ''' </summary>
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Vector3d.ZAxis
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _start = _start.TransformBy(transform)
            _end = _end.TransformBy(transform)
        End Sub
    End Class

    ' Angles in radians counterclockwise about Normal from the plane's X axis, kept in [0, 2pi).
    Partial Public Class Arc
        Inherits Curve

        Private _center As Point3d
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _radius As Double
        Private _startAngle, _endAngle As Double

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, Vector3d.ZAxis, radius, startAngle, endAngle)
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            _center = center
            _normal = normal.GetNormal()
            _radius = radius
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
        End Sub

        Friend Shared Function Normalize(a As Double) As Double
            a = a Mod (2 * Math.PI)
            If a < 0 Then a += 2 * Math.PI
            If a >= 2 * Math.PI Then a = 0
            Return a
        End Function

        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                _center = value
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                _normal = value.GetNormal()
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                _radius = value
            End Set
        End Property

        Public Property StartAngle As Double
            Get
                Return _startAngle
            End Get
            Set(value As Double)
                _startAngle = Normalize(value)
            End Set
        End Property

        Public Property EndAngle As Double
            Get
                Return _endAngle
            End Get
            Set(value As Double)
                _endAngle = Normalize(value)
            End Set
        End Property

        ' In (0, 2pi].
        Public ReadOnly Property TotalAngle As Double
            Get
                Dim t As Double = Normalize(_endAngle - _startAngle)
                Return If(t = 0, 2 * Math.PI, t)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _radius * TotalAngle
            End Get
        End Property

        ' The world point at an angle of the arc's plane.
        Friend Function PointAtAngle(angle As Double) As Point3d
            Dim m As Matrix3d = Matrix3d.PlaneToWorld(New Plane(_center, _normal))
            Return New Point3d(_radius * Math.Cos(angle), _radius * Math.Sin(angle), 0).TransformBy(m)
        End Function

        ' The angle of a world point about the centre, in the arc's plane.
        Friend Function AngleOfPoint(p As Point3d) As Double
            Return (p - _center).AngleOnPlane(New Plane(_center, _normal))
        End Function

        Public Overrides Property StartPoint As Point3d
            Get
                Return PointAtAngle(_startAngle)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return PointAtAngle(_endAngle)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim s As Point3d = StartPoint.TransformBy(transform)
            Dim e As Point3d = EndPoint.TransformBy(transform)
            Dim c As Point3d = _center.TransformBy(transform)
            Dim r As Point3d = PointAtAngle(_startAngle + Math.PI / 2).TransformBy(transform)
            Dim n As Vector3d = _normal.TransformBy(transform).GetNormal()
            _radius = c.DistanceTo(s)
            _center = c
            _normal = n
            Dim total As Double = TotalAngle
            StartAngle = AngleOfPoint(s)
            EndAngle = _startAngle + total
        End Sub
    End Class

    Partial Public Class Circle
        Inherits Curve

        Public Property Center As Point3d
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property Radius As Double

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center
            Me.Normal = normal
            Me.Radius = radius
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return Center + Matrix3d.PlaneToWorld(New Plane(Center, Normal)).CoordinateSystem3d.Xaxis * Radius
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return StartPoint
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim p As Point3d = StartPoint.TransformBy(transform)
            Center = Center.TransformBy(transform)
            Normal = Normal.TransformBy(transform).GetNormal()
            Radius = Center.DistanceTo(p)
        End Sub
    End Class

    ' A lightweight polyline: 2D vertices in the plane of Normal, each with the bulge of the segment
    ' that starts there (tan of a quarter of its sweep, positive counterclockwise about Normal).
    Partial Public Class Polyline
        Inherits Curve

        Friend Structure Vertex
            Public Point As Point2d
            Public Bulge As Double
            Public StartWidth As Double
            Public EndWidth As Double
        End Structure

        Friend Vertices As New List(Of Vertex)
        Private _normal As Vector3d = Vector3d.ZAxis

        Public Property Elevation As Double
        Public Property Closed As Boolean

        Public Sub New()
        End Sub

        Protected Overrides Sub CopyState()
            Vertices = New List(Of Vertex)(Vertices)
        End Sub

        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                _normal = value.GetNormal()
            End Set
        End Property

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Vertices.Insert(index, New Vertex With {.Point = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Sub SetPointAt(index As Integer, pt As Point2d)
            Dim v As Vertex = Vertices(index)
            v.Point = pt
            Vertices(index) = v
        End Sub

        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            Dim v As Vertex = Vertices(index)
            v.Bulge = bulge
            Vertices(index) = v
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Vertices(index).Point
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return Vertices(index).Bulge
        End Function

        Public Function GetStartWidthAt(index As Integer) As Double
            Return Vertices(index).StartWidth
        End Function

        Public Function GetEndWidthAt(index As Integer) As Double
            Return Vertices(index).EndWidth
        End Function

        Friend ReadOnly Property ToWorld As Matrix3d
            Get
                Return Matrix3d.PlaneToWorld(New Plane(Point3d.Origin, _normal))
            End Get
        End Property

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Dim p As Point2d = Vertices(index).Point
            Return New Point3d(p.X, p.Y, Elevation).TransformBy(ToWorld)
        End Function

        ' Segments: one from each vertex, the last only when Closed.
        Public ReadOnly Property NumberOfSegments As Integer
            Get
                Return If(Closed, Vertices.Count, Math.Max(0, Vertices.Count - 1))
            End Get
        End Property

        Public Function GetSegmentType(index As Integer) As SegmentType
            If index >= NumberOfSegments Then Return SegmentType.Empty
            Dim a As Point2d = Vertices(index).Point
            Dim b As Point2d = Vertices((index + 1) Mod Vertices.Count).Point
            If a.GetVectorTo(b).Length = 0 Then Return SegmentType.Coincident
            Return If(Vertices(index).Bulge = 0, SegmentType.Line, SegmentType.Arc)
        End Function

        Public Function GetLineSegment2dAt(index As Integer) As LineSegment2d
            Return New LineSegment2d(Vertices(index).Point, Vertices((index + 1) Mod Vertices.Count).Point)
        End Function

        Public Overrides Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return If(Closed, GetPoint3dAt(0), GetPoint3dAt(Vertices.Count - 1))
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        ' Vertices move with the plane; a bulge keeps its value, its sense read about the new Normal.
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim world As List(Of Point3d) = Enumerable.Range(0, Vertices.Count).Select(Function(i) GetPoint3dAt(i).TransformBy(transform)).ToList()
            _normal = _normal.TransformBy(transform).GetNormal()
            Dim back As Matrix3d = ToWorld.Inverse()
            For i As Integer = 0 To world.Count - 1
                Dim p As Point3d = world(i).TransformBy(back)
                Elevation = p.Z
                SetPointAt(i, New Point2d(p.X, p.Y))
            Next
        End Sub

        Public Sub ConvertFrom(entity As Entity, transferId As Boolean)
            Dim old As Polyline2d = CType(entity, Polyline2d)
            Vertices.Clear()
            For Each v In old.Vertices
                AddVertexAt(NumberOfVertices, New Point2d(v.Key.X, v.Key.Y), v.Value, 0, 0)
            Next
            Closed = old.Closed
            If transferId AndAlso Not old.ObjectId.IsNull Then
                Dim space As BlockTableRecord = CType(old.Database.CurrentSpaceId.Target, BlockTableRecord)
                Dim index As Integer = space.Entities.IndexOf(old.ObjectId)
                SetId(old.Database, New ObjectId(Me, old.ObjectId.Handle))
                If index >= 0 Then space.Entities(index) = ObjectId
            End If
        End Sub
    End Class

    ' An old-style 2D polyline: world vertices with bulges.
    Public Class Polyline2d
        Inherits Curve

        Public Property Vertices As New List(Of KeyValuePair(Of Point3d, Double))
        Public Property Closed As Boolean

        Protected Overrides Sub CopyState()
            Vertices = New List(Of KeyValuePair(Of Point3d, Double))(Vertices)
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return Vertices(0).Key
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return If(Closed, Vertices(0).Key, Vertices(Vertices.Count - 1).Key)
            End Get
            Set(value As Point3d)
                Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
            End Set
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Vertices = Vertices.Select(Function(v) New KeyValuePair(Of Point3d, Double)(v.Key.TransformBy(transform), v.Value)).ToList()
        End Sub
    End Class

#End Region

#Region "Database, tables and transactions"

    Public Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String = ""
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"

        Friend ReadOnly Entities As New List(Of ObjectId)

        Public Function AppendEntity(entity As Entity) As ObjectId
            Dim id As ObjectId = Database.Register(entity)
            Entities.Add(id)
            Database.CurrentTransaction?.Appended(Me, entity)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.ToList().GetEnumerator()
        End Function
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Records As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Return Records(key)
            End Get
        End Property

        Public Function Has(key As String) As Boolean
            Return Records.ContainsKey(key)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Values.ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    ' A drawing: model space in the block table and a "Standard" text style.
    Public Class Database
        Private _lastHandle As Long
        Private ReadOnly _blockTable As New BlockTable
        Private ReadOnly _textStyles As New TextStyleTable
        Friend CurrentTransaction As Transaction

        Public ReadOnly Property TransactionManager As TransactionManager

        Public Sub New()
            TransactionManager = New TransactionManager(Me)
            Register(_blockTable)
            Register(_textStyles)
            Dim model As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
            _blockTable.Records.Add(model.Name, Register(model))
            Dim standard As New TextStyleTableRecord With {.Name = "Standard"}
            _textStyles.Records.Add(standard.Name, Register(standard))
        End Sub

        Friend Function Register(obj As DBObject) As ObjectId
            _lastHandle += 1
            Dim id As New ObjectId(obj, _lastHandle)
            obj.SetId(Me, id)
            Return id
        End Function

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _blockTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return _textStyles.ObjectId
            End Get
        End Property

        ''' <summary>
        ''' Always model space in this stub; in AutoCAD this is whichever space is active, which can
        ''' be a paper space layout.
        ''' </summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return _blockTable(BlockTableRecord.ModelSpace)
            End Get
        End Property

        ' The entities of model space, in the order they were appended.
        Public ReadOnly Property ModelSpaceEntities As IEnumerable(Of Entity)
            Get
                Return CType(CurrentSpaceId.Target, BlockTableRecord).Entities.Select(Function(id) CType(id.Target, Entity)).ToList()
            End Get
        End Property
    End Class

    Public NotInheritable Class HostApplicationServices
        ''' <summary>
        ''' A plain settable property that stays Nothing until a caller assigns it; in AutoCAD it
        ''' gives the database of the active drawing.
        ''' </summary>
        Public Shared Property WorkingDatabase As Database
    End Class

    Public Class TransactionManager
        Private ReadOnly _db As Database

        Friend Sub New(db As Database)
            _db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(_db, _db.CurrentTransaction)
            _db.CurrentTransaction = t
            Return t
        End Function
    End Class

    ' Commit keeps what was appended and changed; Dispose without Commit takes it all back.
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly _db As Database
        Private ReadOnly _outer As Transaction
        Private _ended As Boolean
        Private ReadOnly _saved As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly _appended As New List(Of KeyValuePair(Of BlockTableRecord, Entity))

        Friend Sub New(db As Database, outer As Transaction)
            _db = db
            _outer = outer
        End Sub

        ''' <summary>
        ''' The mode is ignored: every object is snapshotted for undo on its first open in this
        ''' transaction, unless this transaction appended it, and writes work even when it was
        ''' opened ForRead; AutoCAD throws when an object opened for read is modified.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.Target Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.NullObjectId)
            If Not _saved.ContainsKey(id.Target) AndAlso Not _appended.Any(Function(p) p.Value Is id.Target) Then
                _saved.Add(id.Target, CType(id.Target.Clone(), DBObject))
            End If
            Return id.Target
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode)
        End Function

        ''' <summary>
        ''' The body is empty because AppendEntity already records the new entity so that Abort can
        ''' remove it; in AutoCAD this call is what adds a new object to the transaction so that
        ''' commit or abort covers it.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Friend Sub Appended(owner As BlockTableRecord, entity As Entity)
            _appended.Add(New KeyValuePair(Of BlockTableRecord, Entity)(owner, entity))
        End Sub

        ''' <summary>
        ''' A nested commit hands its snapshots and appended entities to the outer transaction, so a
        ''' later abort of the outer one still undoes them; where the outer one already holds a
        ''' snapshot of an object, it keeps its own older one.
        ''' </summary>
        Public Sub Commit()
            If _outer IsNot Nothing Then
                For Each p In _saved
                    If Not _outer._saved.ContainsKey(p.Key) Then _outer._saved.Add(p.Key, p.Value)
                Next
                _outer._appended.AddRange(_appended)
            End If
            [End]()
        End Sub

        Public Sub Abort()
            If _ended Then Return
            For Each p In _saved
                p.Key.RestoreFrom(p.Value)
            Next
            For Each p In _appended
                p.Key.Entities.Remove(p.Value.ObjectId)
            Next
            [End]()
        End Sub

        Private Sub [End]()
            _ended = True
            _db.CurrentTransaction = _outer
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

#End Region

#Region "Result buffers"

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer)
            Me.TypeCode = CShort(typeCode)
        End Sub

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return "(" & TypeCode & "," & If(Value, "") & ")"
        End Function
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable, IDisposable

        Private ReadOnly _values As New List(Of TypedValue)

        Public Sub New()
        End Sub

        Public Sub New(ParamArray values As TypedValue())
            _values.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            _values.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return _values.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

#End Region

End Namespace
