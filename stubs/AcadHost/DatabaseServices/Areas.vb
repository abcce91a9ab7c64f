' Stand-in for the CAD host (AutoCAD .NET API): hatches, regions, MPolygon, polyface meshes, raster images. Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Derived = 4
        Textbox = 8
        Outermost = 16
        NotClosed = 32
        SelfIntersecting = 64
        TextIsland = 128
        Duplicate = 256
    End Enum
    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
        CustomDefined = 2
    End Enum
    Public Enum HatchStyle
        Normal = 0
        Outer = 1
        Ignore = 2
    End Enum
    Public Enum HatchObjectType
        HatchObject = 0
        GradientObject = 1
    End Enum
    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    Partial Public Class BulgeVertex
        Public Property Vertex As Point2d
        Public Property Bulge As Double
        Public Sub New(vertex As Point2d, bulge As Double)
            Me.Vertex = vertex : Me.Bulge = bulge
        End Sub
    End Class

    Partial Public Class BulgeVertexCollection
        Inherits ObjectModel.Collection(Of BulgeVertex)
        Public Sub New()
        End Sub
    End Class

    ''' <summary>One closed boundary: segments plus loop type flags.</summary>
    Friend Class LoopRec
        Public LoopType As HatchLoopTypes
        Public Segs As New List(Of Seg)
    End Class

    Friend Module LoopTools
        Friend Function SignedArea(segs As List(Of Seg)) As Double
            Dim a = segs.Sum(Function(s) s.AreaTerm)
            If segs.Count > 0 AndAlso segs(0).P0.DistanceTo(segs(segs.Count - 1).P1) > SegTools.Eps Then a += New Seg(segs(segs.Count - 1).P1, segs(0).P0, 0).AreaTerm
            Return a
        End Function

        ''' <summary>Chains the segments of several curves end to end (reversing curves where needed).</summary>
        Friend Function Chain(parts As List(Of List(Of Seg))) As List(Of Seg)
            Dim res As New List(Of Seg)
            Dim rest = parts.Where(Function(p) p.Count > 0).ToList
            If rest.Count = 0 Then Return res
            res.AddRange(rest(0)) : rest.RemoveAt(0)
            While rest.Count > 0
                Dim tail = res(res.Count - 1).P1
                Dim best = -1, rev = False, bd = Double.MaxValue
                For i = 0 To rest.Count - 1
                    Dim d0 = rest(i)(0).P0.DistanceTo(tail), d1 = rest(i)(rest(i).Count - 1).P1.DistanceTo(tail)
                    If d0 < bd Then bd = d0 : best = i : rev = False
                    If d1 < bd Then bd = d1 : best = i : rev = True
                Next
                Dim p = rest(best)
                If rev Then p = Enumerable.Reverse(p).Select(Function(s) s.Reversed).ToList
                res.AddRange(p) : rest.RemoveAt(best)
            End While
            Return res
        End Function

        Friend Function CurveSegs(ids As ObjectIdCollection) As List(Of Seg)
            Dim parts As New List(Of List(Of Seg))
            For Each i In ids
                Dim e = TryCast(i.Target, Entity)
                If e IsNot Nothing Then parts.Add(e.Outline())
            Next
            Return Chain(parts)
        End Function

        Friend Function FromBulges(vertices As IList(Of Point2d), bulges As IList(Of Double), z As Double) As List(Of Seg)
            Dim res As New List(Of Seg), n = vertices.Count
            For i = 0 To n - 1
                Dim a = vertices(i), b = vertices((i + 1) Mod n)
                If i = n - 1 AndAlso a.GetDistanceTo(b) < SegTools.Eps Then Exit For
                res.Add(New Seg(New Point3d(a.X, a.Y, z), New Point3d(b.X, b.Y, z), If(bulges IsNot Nothing AndAlso i < bulges.Count, bulges(i), 0)))
            Next
            ' a closing vertex equal to the first one does not make a segment of its own
            If n > 1 AndAlso vertices(0).GetDistanceTo(vertices(n - 1)) < SegTools.Eps AndAlso res.Count > 0 AndAlso res(res.Count - 1).Chord < SegTools.Eps Then res.RemoveAt(res.Count - 1)
            Return res
        End Function

        Friend Function Transform(segs As List(Of Seg), m As Matrix3d) As List(Of Seg)
            Dim mirrored = m(0, 0) * m(1, 1) - m(0, 1) * m(1, 0) < 0
            Return segs.Select(Function(s) New Seg(s.P0.TransformBy(m), s.P1.TransformBy(m), If(mirrored, -s.B, s.B))).ToList
        End Function

        ''' <summary>Points along the loop (arcs divided in 5 degree steps).</summary>
        Friend Function Ring(segs As List(Of Seg)) As List(Of Point3d)
            Dim pts As New List(Of Point3d)
            For Each s In segs
                pts.Add(s.P0)
                If s.IsArc Then
                    Dim n = Math.Max(2, CInt(Math.Ceiling(Math.Abs(s.Sweep) / (Math.PI / 36))))
                    For k = 1 To n - 1 : pts.Add(s.PointAt(k / n)) : Next
                End If
            Next
            Return pts
        End Function

        Friend Function Contains(segs As List(Of Seg), p As Point3d) As Boolean
            Dim r = Ring(segs), inside = False
            For i = 0 To r.Count - 1
                Dim a = r(i), b = r((i + 1) Mod r.Count)
                If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < a.X + (p.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
            Next
            Return inside
        End Function

        ''' <summary>1 inside, 0 on the boundary, -1 outside.</summary>
        Friend Function Classify(segs As List(Of Seg), p As Point3d) As Integer
            For Each s In segs
                If s.PointAt(s.ClosestFraction(p)).DistanceTo(New Point3d(p.X, p.Y, s.P0.Z)) < 0.000001 Then Return 0
            Next
            Return If(Contains(segs, p), 1, -1)
        End Function

        ''' <summary>Test points of a loop: its vertices and the middle of each segment.</summary>
        Private Function Probes(a As List(Of Seg)) As List(Of Point3d)
            Dim all = a.SelectMany(Function(s) {s.P0, s.PointAt(0.5)}).ToList
            ' long outlines are sampled (every k-th point) to keep the tests quick
            Dim k = Math.Max(1, all.Count \ 400)
            Return all.Where(Function(p, i) i Mod k = 0).ToList
        End Function

        ''' <summary>The boundaries of the loops cross (a has points strictly inside and strictly outside b, or the reverse).</summary>
        Friend Function Crosses(a As List(Of Seg), b As List(Of Seg)) As Boolean
            Dim ca = Probes(a).Select(Function(p) Classify(b, p)).ToList
            Dim cb = Probes(b).Select(Function(p) Classify(a, p)).ToList
            Return (ca.Contains(1) AndAlso ca.Contains(-1)) OrElse (cb.Contains(1) AndAlso cb.Contains(-1))
        End Function

        ''' <summary>Loop a lies inside loop b (touching the boundary allowed, not identical).</summary>
        Friend Function Inside(a As List(Of Seg), b As List(Of Seg)) As Boolean
            Dim ca = Probes(a).Select(Function(p) Classify(b, p)).ToList
            If ca.Contains(-1) Then Return False
            If ca.Contains(1) Then Return True
            ' all on the boundary: inside only when b has parts outside a
            Return Probes(b).Any(Function(p) Classify(a, p) = -1)
        End Function

        Friend Function ToHatchLoop(l As LoopRec) As HatchLoop
            Dim h As New HatchLoop(l.LoopType Or HatchLoopTypes.Polyline)
            For Each s In l.Segs : h.Polyline.Add(New BulgeVertex(New Point2d(s.P0.X, s.P0.Y), s.B)) : Next
            Return h
        End Function

        Friend Function FromHatchLoop(h As HatchLoop, z As Double) As LoopRec
            Dim l As New LoopRec With {.LoopType = h.LoopType}
            If h.Polyline.Count > 0 Then
                l.Segs = FromBulges(h.Polyline.Select(Function(v) v.Vertex).ToList, h.Polyline.Select(Function(v) v.Bulge).ToList, z)
            Else
                Dim parts As New List(Of List(Of Seg))
                For Each c In h.Curves : parts.Add(New List(Of Seg) From {c.ToSeg(z)}) : Next
                l.Segs = Chain(parts)
            End If
            Return l
        End Function

        ''' <summary>Area of loops with holes: loops inside an odd number of other loops are holes.</summary>
        ''' <summary>Throws InvalidInput for an empty loop or one without area.</summary>
        Friend Sub CheckLoops(loops As List(Of LoopRec))
            For Each l In loops
                If l.Segs.Count = 0 OrElse Math.Abs(SignedArea(l.Segs)) < SegTools.Eps Then Throw AcErr("InvalidInput")
            Next
        End Sub
        Friend Function NetArea(loops As List(Of LoopRec)) As Double
            Dim a = 0.0
            For Each l In loops
                Dim depth = loops.Where(Function(o) o IsNot l AndAlso l.Segs.Count > 0 AndAlso Inside(l.Segs, o.Segs)).Count
                a += If(depth Mod 2 = 0, 1, -1) * Math.Abs(SignedArea(l.Segs))
            Next
            Return a
        End Function
    End Module

    Partial Public Class HatchLoop
        Public Property LoopType As HatchLoopTypes
        Public ReadOnly Property Polyline As New BulgeVertexCollection
        Public ReadOnly Property Curves As New Curve2dCollection
        Public Sub New(loopType As HatchLoopTypes)
            Me.LoopType = loopType
        End Sub
        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return Polyline.Count > 0
            End Get
        End Property
    End Class

    Partial Public Class Hatch
        Inherits Entity
        Private _loops As New List(Of LoopRec)
        Private _patternName As String = "SOLID"
        Private _patternType As HatchPatternType = HatchPatternType.PreDefined
        Private _scale As Double = 1
        Private _angle As Double
        Private _space As Double = 1
        Private _double As Boolean
        Private _style As HatchStyle = HatchStyle.Normal
        Private _objType As HatchObjectType = HatchObjectType.HatchObject
        Private _assoc As Boolean
        Private _elevation As Double
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _evaluated As Boolean
        Public Sub New()
        End Sub

        Friend Overrides Function Outline() As List(Of Seg)
            Return _loops.SelectMany(Function(l) l.Segs).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        Public Sub SetHatchPattern(patType As HatchPatternType, name As String)
            WillChange()
            _patternType = patType : _patternName = name
        End Sub
        Public ReadOnly Property PatternName As String
            Get
                Return _patternName
            End Get
        End Property
        Public ReadOnly Property PatternType As HatchPatternType
            Get
                Return _patternType
            End Get
        End Property
        Public Property PatternScale As Double
            Get
                Return _scale
            End Get
            Set(value As Double)
                WillChange()
                _scale = value
            End Set
        End Property
        Public Property PatternAngle As Double
            Get
                Return _angle
            End Get
            Set(value As Double)
                WillChange()
                _angle = value
            End Set
        End Property
        Public Property PatternSpace As Double
            Get
                Return _space
            End Get
            Set(value As Double)
                WillChange()
                _space = value
            End Set
        End Property
        Public Property PatternDouble As Boolean
            Get
                Return _double
            End Get
            Set(value As Boolean)
                WillChange()
                _double = value
            End Set
        End Property
        Public Property HatchStyle As HatchStyle
            Get
                Return _style
            End Get
            Set(value As HatchStyle)
                WillChange()
                _style = value
            End Set
        End Property
        Public Property HatchObjectType As HatchObjectType
            Get
                Return _objType
            End Get
            Set(value As HatchObjectType)
                WillChange()
                _objType = value
            End Set
        End Property
        Public Property Associative As Boolean
            Get
                Return _assoc
            End Get
            Set(value As Boolean)
                WillChange()
                _assoc = value
            End Set
        End Property
        Public Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                WillChange()
                _elevation = value
            End Set
        End Property
        Public Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                WillChange()
                _normal = value
            End Set
        End Property
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return _loops.Count
            End Get
        End Property
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            WillChange()
            _loops.Add(New LoopRec With {.LoopType = loopType, .Segs = LoopTools.CurveSegs(dbObjIds)})
            _evaluated = False
        End Sub
        Public Sub AppendLoop(loopType As HatchLoopTypes, vertices As Point2dCollection, bulges As DoubleCollection)
            WillChange()
            _loops.Add(New LoopRec With {.LoopType = loopType, .Segs = LoopTools.FromBulges(vertices, bulges, _elevation)})
            _evaluated = False
        End Sub
        Public Sub AppendLoop(hatchLoop As HatchLoop)
            WillChange()
            _loops.Add(LoopTools.FromHatchLoop(hatchLoop, _elevation))
            _evaluated = False
        End Sub
        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Return LoopTools.ToHatchLoop(_loops(loopIndex))
        End Function
        ''' <summary>Checks that every loop is closed and not degenerate.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
            LoopTools.CheckLoops(_loops)
            _evaluated = True
        End Sub
        Public ReadOnly Property Area As Double
            Get
                Return LoopTools.NetArea(_loops)
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            For Each l In _loops : l.Segs = LoopTools.Transform(l.Segs, transform) : Next
            _elevation = New Point3d(0, 0, _elevation).TransformBy(transform).Z
            _scale *= transform.GetScale
        End Sub
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each l In _loops
                entitySet.Add(Polyline.FromSegs(l.Segs, True, Me))
            Next
        End Sub
    End Class

    Partial Public Class Region
        Inherits Entity
        Private _loops As New List(Of LoopRec)
        Public Sub New()
        End Sub
        Friend Overrides Function Outline() As List(Of Seg)
            Return _loops.SelectMany(Function(l) l.Segs).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>One region per closed curve, and per closed chain of open curves.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim res As New DBObjectCollection
            Dim open As New List(Of List(Of Seg))
            For Each o In curveSegments
                Dim c = TryCast(o, Curve)
                If c Is Nothing Then Continue For
                Dim s = c.Segs()
                If s.Count = 0 Then Continue For
                If c.Closed Then
                    res.Add(MakeRegion(s, c))
                Else
                    open.Add(s)
                End If
            Next
            ' All open curves are chained into a single loop here, so at most one region comes
            ' from them, and a chain that does not close throws, whereas AutoCAD forms a region
            ' for each closed loop the open curves make.
            If open.Count > 0 Then
                Dim ch = LoopTools.Chain(open)
                If ch(0).P0.DistanceTo(ch(ch.Count - 1).P1) > 0.000001 Then Throw AcErr("InvalidInput")
                res.Add(MakeRegion(ch, TryCast(curveSegments(0), Entity)))
            End If
            Return res
        End Function
        Private Shared Function MakeRegion(s As List(Of Seg), template As Entity) As Region
            Dim r As New Region
            r.CopyEntityProps(template)
            r._loops.Add(New LoopRec With {.LoopType = HatchLoopTypes.External, .Segs = s})
            Return r
        End Function
        Public ReadOnly Property Area As Double
            Get
                Return LoopTools.NetArea(_loops)
            End Get
        End Property
        ''' <summary>Boolean operation with another region (the other region is emptied, as in AutoCAD).</summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            WillChange()
            Dim mine = _loops, other = otherRegion._loops
            Dim res As New List(Of LoopRec)
            If mine.Any(Function(a) other.Any(Function(b) LoopTools.Crosses(a.Segs, b.Segs))) Then
                ' the boundaries cross: split and rejoin them
                _loops = RegionBool.Compute(mine, other, operation)
                otherRegion.WillChange()
                otherRegion._loops = New List(Of LoopRec)
                Return
            End If
            Dim inAny = Function(l As LoopRec, set2 As List(Of LoopRec)) set2.Any(Function(o) LoopTools.Inside(l.Segs, o.Segs))
            Select Case operation
                Case BooleanOperationType.BoolUnite
                    res.AddRange(mine.Where(Function(l) Not inAny(l, other)))
                    res.AddRange(other.Where(Function(l) Not inAny(l, mine)))
                Case BooleanOperationType.BoolIntersect
                    res.AddRange(mine.Where(Function(l) inAny(l, other)))
                    res.AddRange(other.Where(Function(l) inAny(l, mine)))
                Case BooleanOperationType.BoolSubtract
                    res.AddRange(mine.Where(Function(l) Not inAny(l, other)))
                    ' parts of the other region inside this one become holes
                    res.AddRange(other.Where(Function(l) inAny(l, mine)).Select(Function(l) New LoopRec With {.LoopType = HatchLoopTypes.Default, .Segs = l.Segs}))
            End Select
            _loops = res
            otherRegion.WillChange()
            otherRegion._loops = New List(Of LoopRec)
        End Sub
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            For Each l In _loops : l.Segs = LoopTools.Transform(l.Segs, transform) : Next
        End Sub
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each l In _loops
                For Each s In l.Segs : entitySet.Add(Polyline.SegToEntity(s, Me)) : Next
            Next
        End Sub
    End Class

    Partial Public Class MPolygonLoop
        Inherits ObjectModel.Collection(Of BulgeVertex)
        Public Sub New()
        End Sub
    End Class

    ''' <summary>Hatch-like area entity with loops (outer loops and holes).</summary>
    Partial Public Class MPolygon
        Inherits Entity
        Private _loops As New List(Of LoopRec)
        Private _patternName As String = "SOLID"
        Private _patternType As HatchPatternType = HatchPatternType.PreDefined
        Public Sub New()
        End Sub
        Friend Overrides Function Outline() As List(Of Seg)
            Return _loops.SelectMany(Function(l) l.Segs).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        Public Sub SetPattern(patType As HatchPatternType, name As String)
            WillChange()
            _patternType = patType : _patternName = name
        End Sub
        Public ReadOnly Property PatternName As String
            Get
                Return _patternName
            End Get
        End Property
        Public ReadOnly Property PatternType As HatchPatternType
            Get
                Return _patternType
            End Get
        End Property
        ''' <summary>
        ''' The excludeCrossing and tolerance arguments are ignored in this stub, and an open
        ''' boundary is closed with a straight segment, whereas AutoCAD uses both arguments when it
        ''' builds the loop.
        ''' </summary>
        Public Sub AppendLoopFromBoundary(plBoundary As Polyline, excludeCrossing As Boolean, tolerance As Double)
            WillChange()
            Dim s = plBoundary.Segs()
            If s.Count > 0 AndAlso Not plBoundary.Closed AndAlso s(0).P0.DistanceTo(s(s.Count - 1).P1) > SegTools.Eps Then s.Add(New Seg(s(s.Count - 1).P1, s(0).P0, 0))
            _loops.Add(New LoopRec With {.LoopType = HatchLoopTypes.Polyline, .Segs = s})
        End Sub
        ''' <summary>
        ''' This stub only checks that each loop is non-empty and has area, and it computes no fill,
        ''' unlike AutoCAD, which evaluates the pattern geometry.
        ''' </summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
            LoopTools.CheckLoops(_loops)
        End Sub
        Public ReadOnly Property Area As Double
            Get
                Return LoopTools.NetArea(_loops)
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            For Each l In _loops : l.Segs = LoopTools.Transform(l.Segs, transform) : Next
        End Sub
    End Class

    Partial Public Class PolyFaceMeshVertex
        Inherits Entity
        Private _p As Point3d
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d)
            _p = position
        End Sub
        Public Property Position As Point3d
            Get
                Return _p
            End Get
            Set(value As Point3d)
                WillChange()
                _p = value
            End Set
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            _p = _p.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>A face of a polyface mesh: 1-based vertex indices (negative = invisible edge, 0 = unused).</summary>
    Partial Public Class FaceRecord
        Inherits Entity
        Private _v As Short() = New Short(3) {}
        Public Sub New()
        End Sub
        Public Sub New(vertex0 As Short, vertex1 As Short, vertex2 As Short, vertex3 As Short)
            _v = {vertex0, vertex1, vertex2, vertex3}
        End Sub
        Public Function GetVertexAt(faceIndex As Short) As Short
            Return _v(faceIndex)
        End Function
    End Class

    Partial Public Class PolyFaceMesh
        Inherits Entity
        Implements IEnumerable(Of ObjectId)
        Private _verts As New List(Of ObjectId)
        Private _faces As New List(Of ObjectId)
        Public Sub New()
        End Sub
        Public Function AppendVertex(vertexToAppend As PolyFaceMeshVertex) As ObjectId
            Return AppendOwned(vertexToAppend, _verts)
        End Function
        Public Function AppendFaceRecord(faceRecord As FaceRecord) As ObjectId
            Return AppendOwned(faceRecord, _faces)
        End Function
        Private Function Points() As List(Of Point3d)
            Return _verts.Where(Function(i) i.IsValid AndAlso Not i.IsErased).Select(Function(i) CType(i.Target, PolyFaceMeshVertex).Position).ToList
        End Function
        ''' <summary>Visible face edges.</summary>
        Friend Overrides Function Outline() As List(Of Seg)
            Dim pts = Points(), res As New List(Of Seg)
            For Each f In _faces.Where(Function(i) i.IsValid AndAlso Not i.IsErased).Select(Function(i) CType(i.Target, FaceRecord))
                Dim idx = Enumerable.Range(0, 4).Select(Function(k) CInt(f.GetVertexAt(CShort(k)))).Where(Function(v) v <> 0).ToList
                For k = 0 To idx.Count - 1
                    Dim a = idx(k), b = idx((k + 1) Mod idx.Count)
                    If a < 0 OrElse Math.Abs(a) > pts.Count OrElse Math.Abs(b) > pts.Count Then Continue For
                    res.Add(New Seg(pts(a - 1), pts(Math.Abs(b) - 1), 0))
                Next
            Next
            If res.Count = 0 Then res.AddRange(pts.Select(Function(p) New Seg(p, p, 0)))
            Return res
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            For Each i In _verts
                If i.IsValid Then
                    Dim v = CType(i.Target, PolyFaceMeshVertex)
                    v.TransformBy(transform)
                End If
            Next
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return _verts.Concat(_faces).Where(Function(i) i.IsValid AndAlso Not i.IsErased).ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each i In _verts.Concat(_faces).ToList
                If i.IsValid AndAlso i.IsErased <> erasing Then CType(i.Target, DBObject).Erase(erasing)
            Next
        End Sub
    End Class

    Partial Public Class RasterImageDef
        Inherits DBObject
        Private _file As String = ""
        Private _w, _h As Integer
        <Transient> Private _loaded As Boolean
        Public Sub New()
        End Sub
        Public Property SourceFileName As String
            Get
                Return _file
            End Get
            Set(value As String)
                WillChange()
                _file = value
            End Set
        End Property
        ''' <summary>Reads the picture's size in pixels.</summary>
        Public Sub Load()
            WillChange()
            Using img = System.Drawing.Image.FromFile(_file)
                _w = img.Width : _h = img.Height
            End Using
            _loaded = True
        End Sub
        Public ReadOnly Property Size As Vector2d
            Get
                Return New Vector2d(_w, _h)
            End Get
        End Property
        Public Shared Function GetImageDictionary(database As Database) As ObjectId
            Dim nod = CType(database.NamedObjectsDictionaryId.Target, DBDictionary)
            Return If(nod.Contains("ACAD_IMAGE_DICT"), nod.GetAt("ACAD_IMAGE_DICT"), ObjectId.Null)
        End Function
        Public Shared Function CreateImageDictionary(database As Database) As ObjectId
            Dim id = GetImageDictionary(database)
            If Not id.IsNull Then Return id
            Dim nod = CType(database.NamedObjectsDictionaryId.Target, DBDictionary)
            Return nod.SetAt("ACAD_IMAGE_DICT", New DBDictionary)
        End Function
    End Class

    Partial Public Class RasterImage
        Inherits Entity
        Private _defId As ObjectId
        Private _origin As Point3d
        Private _u As Vector3d = Vector3d.XAxis
        Private _v As Vector3d = Vector3d.YAxis
        Private _show As Boolean = True
        Public Sub New()
        End Sub
        Public Property ImageDefId As ObjectId
            Get
                Return _defId
            End Get
            Set(value As ObjectId)
                WillChange()
                _defId = value
            End Set
        End Property
        Public Property Orientation As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(_origin, _u, _v)
            End Get
            Set(value As CoordinateSystem3d)
                WillChange()
                _origin = value.Origin : _u = value.Xaxis : _v = value.Yaxis
            End Set
        End Property
        Public Property ShowImage As Boolean
            Get
                Return _show
            End Get
            Set(value As Boolean)
                WillChange()
                _show = value
            End Set
        End Property
        Public Sub AssociateRasterDef(imageDef As RasterImageDef)
            WillChange()
            _defId = imageDef.ObjectId
        End Sub
        Public ReadOnly Property Width As Double
            Get
                Return _u.Length
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return _v.Length
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                Dim d = TryCast(_defId.Target, RasterImageDef)
                Return If(d Is Nothing, "", d.SourceFileName)
            End Get
        End Property
        Friend Overrides Function Outline() As List(Of Seg)
            Dim pts = {_origin, _origin + _u, _origin + _u + _v, _origin + _v}
            Return Enumerable.Range(0, 4).Select(Function(i) New Seg(pts(i), pts((i + 1) Mod 4), 0)).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            _origin = _origin.TransformBy(transform) : _u = _u.TransformBy(transform) : _v = _v.TransformBy(transform)
        End Sub
    End Class
End Namespace
