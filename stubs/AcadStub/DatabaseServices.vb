' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices: an in-memory drawing (entities with hex
' handles, layers, model space and named blocks, transactions) read from the plain text drawing
' format that the README describes. Only the members the plug-in calls, plus the few stand-in
' members the host and tests need (marked so). AutoCAD itself can't be had here.
Imports System.Globalization
Imports System.IO
Imports System.Math
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Keeps a drawing in memory: a Database registers every object under a hex handle and holds a
    ''' layer table and a block table of records, and ReadDwgFile fills model space and named blocks
    ''' from the text format line by line. Entities are boxes, circles and 2D polylines that report
    ''' corner or extreme points for their extents.
    ''' </summary>
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
        LayerName = 8
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
    End Enum

    Public Enum FindFileHint
        [Default] = 0
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, Optional value As Object = Nothing)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IDisposable
        Private ReadOnly _values As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            _values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return CType(_values.Clone(), TypedValue())
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(Target.HandleValue)
            End Get
        End Property
        Public Function GetObject(mode As OpenMode) As DBObject
            If Target Is Nothing OrElse Target.IsErased Then Throw New InvalidOperationException("eWasErased")
            Return Target
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
        Public Sub New(ids As ObjectId())
            MyBase.New(ids)
        End Sub
    End Class

    Public Class DBObject
        Implements IDisposable
        Friend HandleValue As Long
        Friend Owner As List(Of Entity)
        Public Property IsErased As Boolean
        Public ReadOnly Property Id As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
        Public Sub [Erase]()
            IsErased = True
            If Owner IsNot Nothing Then Owner.Remove(TryCast(Me, Entity))
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
        Friend Shared Function Of3d(pts As IEnumerable(Of Point3d)) As Extents3d
            Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                 New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
        End Function
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property Visible As Boolean = True
        ''' <summary>Stand-in: True between Highlight and Unhighlight.</summary>
        Public Property IsHighlighted As Boolean
        Friend MustOverride ReadOnly Property DxfName As String
        Friend MustOverride Function Points() As IEnumerable(Of Point3d)
        Public MustOverride Sub TransformBy(m As Matrix3d)
        Public Overridable ReadOnly Property Bounds As Extents3d?
            Get
                Return Extents3d.Of3d(Points())
            End Get
        End Property
        Public Overridable ReadOnly Property Ecs As Matrix3d
            Get
                Return Matrix3d.Identity
            End Get
        End Property
        Public Sub Highlight()
            IsHighlighted = True
        End Sub
        Public Sub Unhighlight()
            IsHighlighted = False
        End Sub
    End Class

    Public Class Solid3dMassProperties
        Public ReadOnly Property Extents As Extents3d
        Friend Sub New(e As Extents3d)
            Extents = e
        End Sub
    End Class

    ''' <summary>A solid is kept as a box between two corners.</summary>
    Public Class Solid3d
        Inherits Entity
        Private _min, _max As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "3DSOLID"
        Friend Sub New(a As Point3d, b As Point3d)
            _min = New Point3d(Min(a.X, b.X), Min(a.Y, b.Y), Min(a.Z, b.Z))
            _max = New Point3d(Max(a.X, b.X), Max(a.Y, b.Y), Max(a.Z, b.Z))
        End Sub
        Public Sub New()
        End Sub
        Public Sub CreateBox(x As Double, y As Double, z As Double)
            _min = New Point3d(-x / 2, -y / 2, -z / 2)
            _max = New Point3d(x / 2, y / 2, z / 2)
        End Sub
        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return From i In Enumerable.Range(0, 8)
                   Select New Point3d(If((i And 1) = 0, _min.X, _max.X), If((i And 2) = 0, _min.Y, _max.Y), If((i And 4) = 0, _min.Z, _max.Z))
        End Function
        ''' <summary>
        ''' The new box is the axis-aligned bounds of the eight transformed corners, so rotating a
        ''' 2×2 base by 45° about Z gives about 2.83×2.83, unlike AutoCAD, which rotates the solid
        ''' itself.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim e = Extents3d.Of3d(Points().Select(Function(p) m.Apply(p)).ToList())
            _min = e.MinPoint : _max = e.MaxPoint
        End Sub
        Public ReadOnly Property MassProperties As Solid3dMassProperties
            Get
                Return New Solid3dMassProperties(Bounds.Value)
            End Get
        End Property

        ''' <summary>Writes the box's 12 facets, binary unless asciiFlag.</summary>
        Public Sub StlOut(path As String, asciiFlag As Boolean)
            Dim c = Points().ToArray()
            ' Each face: outward normal and its four corner indices, counterclockwise seen from outside.
            Dim normals = {New Vector3d(0, 0, -1), New Vector3d(0, 0, 1), New Vector3d(0, -1, 0), New Vector3d(0, 1, 0), New Vector3d(-1, 0, 0), New Vector3d(1, 0, 0)}
            Dim quads = {New Integer() {0, 2, 3, 1}, New Integer() {4, 5, 7, 6}, New Integer() {0, 1, 5, 4}, New Integer() {2, 6, 7, 3}, New Integer() {0, 4, 6, 2}, New Integer() {1, 3, 7, 5}}
            Dim tris As New List(Of Tuple(Of Vector3d, Point3d()))
            For f = 0 To 5
                Dim q = quads(f)
                tris.Add(Tuple.Create(normals(f), {c(q(0)), c(q(1)), c(q(2))}))
                tris.Add(Tuple.Create(normals(f), {c(q(0)), c(q(2)), c(q(3))}))
            Next
            If asciiFlag Then
                Using w As New StreamWriter(path)
                    w.WriteLine("solid box")
                    For Each t In tris
                        w.WriteLine(String.Format(CultureInfo.InvariantCulture, "facet normal {0} {1} {2}", t.Item1.X, t.Item1.Y, t.Item1.Z))
                        w.WriteLine("outer loop")
                        For Each p In t.Item2
                            w.WriteLine(String.Format(CultureInfo.InvariantCulture, "vertex {0} {1} {2}", p.X, p.Y, p.Z))
                        Next
                        w.WriteLine("endloop") : w.WriteLine("endfacet")
                    Next
                    w.WriteLine("endsolid box")
                End Using
            Else
                Using w As New BinaryWriter(File.Create(path))
                    w.Write(New Byte(79) {})
                    w.Write(CUInt(tris.Count))
                    For Each t In tris
                        For Each v In {t.Item1.X, t.Item1.Y, t.Item1.Z}
                            w.Write(CSng(v))
                        Next
                        For Each p In t.Item2
                            w.Write(CSng(p.X)) : w.Write(CSng(p.Y)) : w.Write(CSng(p.Z))
                        Next
                        w.Write(CUShort(0))
                    Next
                End Using
            End If
        End Sub
    End Class

    Public Class Circle
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "CIRCLE"
        Public Property Center As Point3d
        Public Property Radius As Double
        Public ReadOnly Property Diameter As Double
            Get
                Return 2 * Radius
            End Get
        End Property
        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Return {New Point3d(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3d(Center.X + Radius, Center.Y + Radius, Center.Z)}
        End Function
        ''' <summary>
        ''' Only the center is mapped, so a scaling leaves the radius unchanged, unlike AutoCAD,
        ''' where scaling a circle scales its radius.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Center = m.Apply(Center)
        End Sub
    End Class

    ''' <summary>A lightweight polyline at elevation 0: 2D vertices, each with the bulge of the segment it starts.</summary>
    Public Class Polyline
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"
        Private ReadOnly _pts As New List(Of Point2d)
        Private ReadOnly _bulges As New List(Of Double)
        ''' <summary>Stand-in: the plane's normal, which sets the ECS.</summary>
        Public Property Normal As New Vector3d(0, 0, 1)

        ''' <summary>
        ''' Only resets the layer to 0, unlike AutoCAD, which takes the current layer and the
        ''' database's other defaults.
        ''' </summary>
        Public Sub SetDatabaseDefaults()
            Layer = "0"
        End Sub
        ''' <summary>
        ''' Start and end widths are dropped, unlike AutoCAD, which stores them per vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            _pts.Insert(index, pt) : _bulges.Insert(index, bulge)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _pts.Count
            End Get
        End Property
        ''' <summary>
        ''' Builds the point from the 2D vertex at Z 0 and ignores Normal, unlike AutoCAD, which
        ''' returns the start point in world coordinates through the polyline's plane.
        ''' </summary>
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return New Point3d(_pts(0).X, _pts(0).Y, 0)
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return New Point3d(_pts(_pts.Count - 1).X, _pts(_pts.Count - 1).Y, 0)
            End Get
        End Property
        Public Function GetBulgeAt(i As Integer) As Double
            Return _bulges(i)
        End Function
        Public Function GetLineSegment2dAt(i As Integer) As LineSegment2d
            Return New LineSegment2d(_pts(i), _pts(i + 1))
        End Function
        Public Function GetArcSegment2dAt(i As Integer) As CircularArc2d
            If _bulges(i) = 0 Then Throw New InvalidOperationException("eNotApplicable")
            Return New CircularArc2d(_pts(i), _pts(i + 1), _bulges(i))
        End Function
        Public Sub ReverseCurve()
            _pts.Reverse()
            Dim b = _bulges.Take(_bulges.Count - 1).Reverse().Select(Function(x) -x).ToList()
            _bulges.Clear() : _bulges.AddRange(b) : _bulges.Add(0)
        End Sub
        Friend Overrides Function Points() As IEnumerable(Of Point3d)
            Dim r = _pts.Select(Function(p) New Point3d(p.X, p.Y, 0)).ToList()
            ' An arc segment also reaches the quadrant points that its sweep passes.
            For i = 0 To _pts.Count - 2
                If _bulges(i) <> 0 Then
                    Dim a = GetArcSegment2dAt(i)
                    For q = 0 To 3
                        If a.Spans(q * PI / 2) Then r.Add(New Point3d(a.Center.X + a.Radius * Cos(q * PI / 2), a.Center.Y + a.Radius * Sin(q * PI / 2), 0))
                    Next
                End If
            Next
            Return r
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            For i = 0 To _pts.Count - 1
                Dim p = m.Apply(New Point3d(_pts(i).X, _pts(i).Y, 0))
                _pts(i) = New Point2d(p.X, p.Y)
            Next
        End Sub
        Public Overrides ReadOnly Property Ecs As Matrix3d
            Get
                Return Matrix3d.PlaneToWorld(Normal)
            End Get
        End Property
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property IsOff As Boolean
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly Entities As New List(Of Entity)
        Friend Db As Database
        Public Function AppendEntity(ent As Entity) As ObjectId
            Db.Register(ent)
            ent.Owner = Entities
            Entities.Add(ent)
            Return ent.Id
        End Function
        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(Entities.Select(Function(e) e.Id).ToList())
        End Function
    End Class

    Public Class SymbolTableEnumerator
        Private ReadOnly _ids As List(Of ObjectId)
        Private _i As Integer = -1
        Friend Sub New(ids As List(Of ObjectId))
            _ids = ids
        End Sub
        Public Function MoveNext() As Boolean
            _i += 1
            Return _i < _ids.Count
        End Function
        Public ReadOnly Property Current As ObjectId
            Get
                Return _ids(_i)
            End Get
        End Property
    End Class

    Public Class BlockTableRecordEnumerator
        Inherits SymbolTableEnumerator
        Friend Sub New(ids As List(Of ObjectId))
            MyBase.New(ids)
        End Sub
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Friend ReadOnly Records As New List(Of SymbolTableRecord)
        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Find(name)
                If r Is Nothing Then Throw New KeyNotFoundException("eKeyNotFound: " & name)
                Return r.Id
            End Get
        End Property
        Public Function GetEnumerator() As SymbolTableEnumerator
            Return New SymbolTableEnumerator(Records.Select(Function(r) r.Id).ToList())
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Height As Double
        Public Property Width As Double
        Public Property ViewDirection As Vector3d
    End Class

    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' The mode is ignored, so an object opened ForRead can still be changed, unlike AutoCAD,
        ''' which throws eNotOpenForWrite on such a change.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.GetObject(mode)
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        ''' <summary>
        ''' Commit and Dispose do nothing, so changes stay even without Commit, unlike AutoCAD,
        ''' which rolls back an uncommitted transaction when it is disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Implements IDisposable
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
        Public Shared ReadOnly Property Current As New HostApplicationServices()

        ''' <summary>The path when it exists, else the file of that name beside db's drawing.</summary>
        Public Function FindFile(fileName As String, db As Database, hint As FindFileHint) As String
            ' Unlike AutoCAD, no support file search path is consulted and the hint is ignored.
            If File.Exists(fileName) Then Return fileName
            Dim name = fileName.Split("\"c, "/"c).Last()
            If db IsNot Nothing AndAlso db.Filename IsNot Nothing Then
                Dim beside = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(db.Filename)), name)
                If File.Exists(beside) Then Return beside
            End If
            Throw New FileNotFoundException("eFileNotFound", fileName)
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly _objects As New Dictionary(Of Long, DBObject)
        Private _nextHandle As Long = 1
        Private ReadOnly _layers As New LayerTable()
        Private ReadOnly _blocks As New BlockTable()
        Public ReadOnly Property TransactionManager As New TransactionManager()
        ''' <summary>Stand-in: the drawing file this database was read from.</summary>
        Public Property Filename As String

        ''' <summary>
        ''' Both flags are ignored: layer 0 and model space are always created, even where AutoCAD
        ''' would leave the database empty for ReadDwgFile.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Register(_layers) : Register(_blocks)
            AddLayer("0", False)
            Block(BlockTableRecord.ModelSpace)
        End Sub

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return _layers.Id
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _blocks.Id
            End Get
        End Property

        Friend Sub Register(o As DBObject)
            If o.HandleValue = 0 Then
                o.HandleValue = _nextHandle
            End If
            _objects(o.HandleValue) = o
            _nextHandle = Math.Max(_nextHandle, o.HandleValue + 1)
        End Sub

        Private Sub AddLayer(name As String, isOff As Boolean)
            Dim r = CType(_layers.Find(name), LayerTableRecord)
            If r Is Nothing Then
                r = New LayerTableRecord With {.Name = name}
                Register(r) : _layers.Records.Add(r)
            End If
            r.IsOff = isOff
        End Sub

        Private Function Block(name As String) As BlockTableRecord
            Dim r = CType(_blocks.Find(name), BlockTableRecord)
            If r Is Nothing Then
                r = New BlockTableRecord With {.Name = name, .Db = Me}
                Register(r) : _blocks.Records.Add(r)
            End If
            Return r
        End Function

        ''' <summary>
        ''' createIfNotFound is ignored, so an unknown handle always throws, whereas AutoCAD with
        ''' createIfNotFound True returns an id for the handle instead.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, h As Handle, identifier As Integer) As ObjectId
            Dim o As DBObject = Nothing
            If Not _objects.TryGetValue(h.Value, o) Then Throw New KeyNotFoundException("eUnknownHandle: " & h.Value.ToString("X"))
            Return o.Id
        End Function

        ''' <summary>Reads a drawing in the stand-in's text format (see README).</summary>
        Public Sub ReadDwgFile(fileName As String, share As FileShare, allowCPConversion As Boolean, password As String)
            ' Parses the plain text format, not DWG, and ignores share, allowCPConversion and
            ' password.
            Me.Filename = fileName
            Dim owner = Block(BlockTableRecord.ModelSpace)
            Dim n = 0
            For Each raw In File.ReadAllLines(fileName)
                n += 1
                Dim f = raw.Split("#"c)(0).Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 Then Continue For
                Dim num = Function(i As Integer) Double.Parse(f(i), CultureInfo.InvariantCulture)
                Dim ent As Entity = Nothing
                Select Case f(0).ToLowerInvariant()
                    Case "layer"
                        AddLayer(f(1), f.Length > 2 AndAlso f(2).ToLowerInvariant() = "off")
                    Case "block"
                        owner = Block(f(1))
                    Case "endblock"
                        owner = Block(BlockTableRecord.ModelSpace)
                    Case "solid"
                        ent = New Solid3d(New Point3d(num(3), num(4), num(5)), New Point3d(num(6), num(7), num(8)))
                    Case "circle"
                        ent = New Circle With {.Center = New Point3d(num(3), num(4), num(5)), .Radius = num(6)}
                    Case "pline"
                        Dim pl As New Polyline()
                        For i = 3 To f.Length - 1
                            Dim v = f(i).Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
                            pl.AddVertexAt(i - 3, New Point2d(v(0), v(1)), If(v.Length > 2, v(2), 0), 0, 0)
                        Next
                        ent = pl
                    Case Else
                        Throw New InvalidDataException(fileName & "(" & n & "): unknown record " & f(0))
                End Select
                If ent IsNot Nothing Then
                    ent.HandleValue = Convert.ToInt64(f(1), 16)
                    ent.Layer = f(2)
                    AddLayer(f(2), If(CType(_layers.Find(f(2)), LayerTableRecord)?.IsOff, False))
                    owner.AppendEntity(ent)
                End If
            Next
        End Sub

        ''' <summary>Copies source's model space into a new block named blockName.</summary>
        Public Function Insert(blockName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' Moves the source's model-space entities themselves into the block, giving them new
            ' handles while the source still lists them, unlike AutoCAD, which copies them and
            ' leaves the source untouched; preserveSourceDatabase is ignored.
            Dim b = Block(blockName)
            For Each ent In source.Block(BlockTableRecord.ModelSpace).Entities.ToList()
                ent.HandleValue = 0
                b.AppendEntity(ent)
            Next
            Return b.Id
        End Function

        ''' <summary>Stand-in: model-space entities, for selections.</summary>
        Friend ReadOnly Property ModelSpaceEntities As List(Of Entity)
            Get
                Return Block(BlockTableRecord.ModelSpace).Entities
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
