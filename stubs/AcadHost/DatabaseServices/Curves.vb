' Stand-in for the CAD host (AutoCAD .NET API): curve entities (Polyline, Line, Arc, Circle, Polyline2d/3d). Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum SegmentType
        Line = 0
        Arc = 1
        Coincident = 2
        Point = 3
        Empty = 4
    End Enum

    Friend Class PolyVertex
        Public X, Y, Bulge, StartWidth, EndWidth As Double
    End Class

    Partial Public Class Polyline
        Inherits Curve
        Private _v As New List(Of PolyVertex)
        Private _closed As Boolean
        Private _elevation As Double
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _plinegen As Boolean

        Public Sub New()
        End Sub
        ''' <summary>A polyline with room reserved for the given number of vertices.</summary>
        Public Sub New(vertices As Integer)
            _v.Capacity = Math.Max(0, vertices)
        End Sub

        Friend Overrides Function Segs() As List(Of Seg)
            Dim res As New List(Of Seg)
            Dim n = _v.Count
            If n = 0 Then Return res
            If n = 1 Then res.Add(New Seg(P3(0), P3(0), 0)) : Return res
            For i = 0 To If(_closed, n - 1, n - 2)
                res.Add(New Seg(P3(i), P3((i + 1) Mod n), _v(i).Bulge))
            Next
            Return res
        End Function
        Private Function P3(i As Integer) As Point3d
            Return New Point3d(_v(i).X, _v(i).Y, _elevation)
        End Function
        Private Sub CheckIndex(i As Integer)
            If i < 0 OrElse i >= _v.Count Then Throw AcErr("InvalidIndex")
        End Sub

        ''' <summary>Polyline from segments, taking the entity properties of a template.</summary>
        Friend Overloads Shared Function FromSegs(segs As List(Of Seg), closed As Boolean, template As Entity) As Polyline
            Dim p As New Polyline
            p.CopyEntityProps(template)
            For Each s In segs
                p._v.Add(New PolyVertex With {.X = s.P0.X, .Y = s.P0.Y, .Bulge = s.B})
            Next
            Dim last = segs(segs.Count - 1)
            If closed AndAlso last.P1.DistanceTo(segs(0).P0) < SegTools.Eps Then
                p._closed = True
            Else
                p._v.Add(New PolyVertex With {.X = last.P1.X, .Y = last.P1.Y})
            End If
            p._elevation = segs(0).P0.Z
            Return p
        End Function

        Friend Shared Function SegToEntity(s As Seg, template As Entity) As Entity
            Dim e As Entity
            If s.IsArc Then
                Dim c = s.Center, a0 = Math.Atan2(s.P0.Y - c.Y, s.P0.X - c.X), a1 = Math.Atan2(s.P1.Y - c.Y, s.P1.X - c.X)
                e = If(s.B > 0, New Arc(c, s.Radius, a0, a1), New Arc(c, s.Radius, a1, a0))
            Else
                e = New Line(s.P0, s.P1)
            End If
            e.CopyEntityProps(template)
            Return e
        End Function

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return _v.Count
            End Get
        End Property
        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                WillChange()
                _closed = value
            End Set
        End Property
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return _closed
            End Get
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
        Public Property Plinegen As Boolean
            Get
                Return _plinegen
            End Get
            Set(value As Boolean)
                WillChange()
                _plinegen = value
            End Set
        End Property
        Public Property ConstantWidth As Double
            Get
                Return If(_v.Count = 0, 0, _v(0).StartWidth)
            End Get
            Set(value As Double)
                WillChange()
                For Each v In _v : v.StartWidth = value : v.EndWidth = value : Next
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return TotalLength
            End Get
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            If index < 0 OrElse index > _v.Count Then Throw AcErr("InvalidIndex")
            WillChange()
            _v.Insert(index, New PolyVertex With {.X = pt.X, .Y = pt.Y, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub
        Public Sub RemoveVertexAt(index As Integer)
            CheckIndex(index)
            WillChange()
            _v.RemoveAt(index)
        End Sub
        Public Function GetPoint2dAt(index As Integer) As Point2d
            CheckIndex(index)
            Return New Point2d(_v(index).X, _v(index).Y)
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            CheckIndex(index)
            Return P3(index)
        End Function
        Public Sub SetPointAt(index As Integer, pt As Point2d)
            CheckIndex(index)
            WillChange()
            _v(index).X = pt.X : _v(index).Y = pt.Y
        End Sub
        Public Function GetBulgeAt(index As Integer) As Double
            CheckIndex(index)
            Return _v(index).Bulge
        End Function
        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            CheckIndex(index)
            WillChange()
            _v(index).Bulge = bulge
        End Sub
        Public Function GetStartWidthAt(index As Integer) As Double
            CheckIndex(index)
            Return _v(index).StartWidth
        End Function
        Public Function GetEndWidthAt(index As Integer) As Double
            CheckIndex(index)
            Return _v(index).EndWidth
        End Function
        Public Sub SetStartWidthAt(index As Integer, width As Double)
            CheckIndex(index)
            WillChange()
            _v(index).StartWidth = width
        End Sub
        Public Sub SetEndWidthAt(index As Integer, width As Double)
            CheckIndex(index)
            WillChange()
            _v(index).EndWidth = width
        End Sub
        Public Function GetSegmentType(index As Integer) As SegmentType
            CheckIndex(index)
            If _v.Count = 1 Then Return SegmentType.Point
            If index = _v.Count - 1 AndAlso Not _closed Then Return SegmentType.Empty
            Dim s = New Seg(P3(index), P3((index + 1) Mod _v.Count), _v(index).Bulge)
            If s.Chord < SegTools.Eps Then Return SegmentType.Coincident
            Return If(s.IsArc, SegmentType.Arc, SegmentType.Line)
        End Function

        Public Overrides ReadOnly Property Area As Double
            Get
                Return Math.Abs(SignedArea)
            End Get
        End Property

        ''' <summary>
        ''' The normal is left as it was, and the elevation becomes the transformed Z of the last
        ''' vertex. AutoCAD turns the normal along with the polyline, so a rotation out of the XY
        ''' plane gives a different result here.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            Dim mirrored = transform(0, 0) * transform(1, 1) - transform(0, 1) * transform(1, 0) < 0
            Dim sc = transform.GetScale
            Dim z = _elevation
            For Each v In _v
                Dim p = New Point3d(v.X, v.Y, _elevation).TransformBy(transform)
                v.X = p.X : v.Y = p.Y : z = p.Z
                If mirrored Then v.Bulge = -v.Bulge
                v.StartWidth *= sc : v.EndWidth *= sc
            Next
            _elevation = z
        End Sub

        Public Overrides Sub ReverseCurve()
            WillChange()
            Dim n = _v.Count
            If n < 2 Then Return
            Dim old = _v.Select(Function(v) New PolyVertex With {.X = v.X, .Y = v.Y, .Bulge = v.Bulge, .StartWidth = v.StartWidth, .EndWidth = v.EndWidth}).ToList
            _v.Clear()
            If _closed Then
                ' vertex order 0, n-1, ..., 1; the segment into vertex k now leaves it
                For k = 0 To n - 1
                    Dim src = (n - k) Mod n
                    Dim prev = (src - 1 + n) Mod n
                    _v.Add(New PolyVertex With {.X = old(src).X, .Y = old(src).Y, .Bulge = -old(prev).Bulge, .StartWidth = old(prev).EndWidth, .EndWidth = old(prev).StartWidth})
                Next
            Else
                For k = n - 1 To 0 Step -1
                    Dim prev = k - 1
                    _v.Add(New PolyVertex With {.X = old(k).X, .Y = old(k).Y,
                        .Bulge = If(prev >= 0, -old(prev).Bulge, 0), .StartWidth = If(prev >= 0, old(prev).EndWidth, 0), .EndWidth = If(prev >= 0, old(prev).StartWidth, 0)})
                Next
            End If
        End Sub

        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            For i = 0 To _v.Count - 1 : stretchPoints.Add(P3(i)) : Next
        End Sub
    End Class

    Partial Public Class Line
        Inherits Curve
        Private _p0, _p1 As Point3d
        Public Sub New()
        End Sub
        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _p0 = pointer1 : _p1 = pointer2
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {New Seg(_p0, _p1, 0)}
        End Function
        Friend Overrides Function ParamOf(i As Integer, t As Double) As Double
            Return t * _p0.DistanceTo(_p1)
        End Function
        Friend Overrides Sub Locate(param As Double, ByRef i As Integer, ByRef t As Double)
            Dim l = _p0.DistanceTo(_p1)
            i = 0 : t = If(l = 0, 0, param / l)
        End Sub
        Friend Overrides Function FromSegs(segs As List(Of Seg), closed As Boolean) As Curve
            If segs.Count <> 1 OrElse segs(0).IsArc Then Return MyBase.FromSegs(segs, closed)
            Return CType(Polyline.SegToEntity(segs(0), Me), Curve)
        End Function
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return False
            End Get
        End Property
        Public Shadows Property StartPoint As Point3d
            Get
                Return _p0
            End Get
            Set(value As Point3d)
                WillChange()
                _p0 = value
            End Set
        End Property
        Public Shadows Property EndPoint As Point3d
            Get
                Return _p1
            End Get
            Set(value As Point3d)
                WillChange()
                _p1 = value
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return _p0.DistanceTo(_p1)
            End Get
        End Property
        Public ReadOnly Property Angle As Double
            Get
                Return New Vector2d(_p1.X - _p0.X, _p1.Y - _p0.Y).Angle
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            _p0 = _p0.TransformBy(transform) : _p1 = _p1.TransformBy(transform)
        End Sub
        Public Overrides Sub ReverseCurve()
            WillChange()
            Dim t = _p0 : _p0 = _p1 : _p1 = t
        End Sub
    End Class

    Partial Public Class Arc
        Inherits Curve
        Private _c As Point3d, _r, _a0, _a1 As Double
        Private _normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            _c = center : _r = radius : _a0 = Norm(startAngle) : _a1 = Norm(endAngle)
        End Sub
        ''' <summary>
        ''' Angles are measured about the center in the world XY plane whatever the normal is, and
        ''' the normal is only stored. AutoCAD measures the start and end angles in the plane the
        ''' normal defines.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, radius, startAngle, endAngle)
            _normal = normal
        End Sub
        Private Shared Function Norm(a As Double) As Double
            a = a Mod (2 * Math.PI)
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function
        Private ReadOnly Property SweepAngle As Double
            Get
                Dim s = _a1 - _a0
                If s <= 0 Then s += 2 * Math.PI
                Return s
            End Get
        End Property
        Friend Overrides Function Segs() As List(Of Seg)
            Dim p0 = New Point3d(_c.X + _r * Math.Cos(_a0), _c.Y + _r * Math.Sin(_a0), _c.Z)
            Dim p1 = New Point3d(_c.X + _r * Math.Cos(_a1), _c.Y + _r * Math.Sin(_a1), _c.Z)
            Return New List(Of Seg) From {New Seg(p0, p1, Math.Tan(SweepAngle / 4))}
        End Function
        Friend Overrides Function ParamOf(i As Integer, t As Double) As Double
            Return _a0 + t * SweepAngle
        End Function
        Friend Overrides Sub Locate(param As Double, ByRef i As Integer, ByRef t As Double)
            i = 0 : t = (param - _a0) / SweepAngle
        End Sub
        Friend Overrides ReadOnly Property OffsetSense As Integer
            Get
                Return -1
            End Get
        End Property
        Friend Overrides Function FromSegs(segs As List(Of Seg), closed As Boolean) As Curve
            If segs.Count <> 1 OrElse Not segs(0).IsArc Then Return MyBase.FromSegs(segs, closed)
            Return CType(Polyline.SegToEntity(segs(0), Me), Curve)
        End Function
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return False
            End Get
        End Property
        Public Property Center As Point3d
            Get
                Return _c
            End Get
            Set(value As Point3d)
                WillChange()
                _c = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return _r
            End Get
            Set(value As Double)
                WillChange()
                _r = value
            End Set
        End Property
        Public Property StartAngle As Double
            Get
                Return _a0
            End Get
            Set(value As Double)
                WillChange()
                _a0 = Norm(value)
            End Set
        End Property
        Public Property EndAngle As Double
            Get
                Return _a1
            End Get
            Set(value As Double)
                WillChange()
                _a1 = Norm(value)
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return _r * SweepAngle
            End Get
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
        ''' <summary>
        ''' Non-uniform scaling is applied here through the single GetScale factor, and the normal
        ''' is left unchanged. AutoCAD rejects non-uniform scaling of an arc with
        ''' eCannotScaleNonUniformly and turns the normal with the transform.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            Dim p0 = StartPoint.TransformBy(transform), p1 = EndPoint.TransformBy(transform)
            Dim mirrored = transform(0, 0) * transform(1, 1) - transform(0, 1) * transform(1, 0) < 0
            _c = _c.TransformBy(transform) : _r *= transform.GetScale
            Dim a0 = Math.Atan2(p0.Y - _c.Y, p0.X - _c.X), a1 = Math.Atan2(p1.Y - _c.Y, p1.X - _c.X)
            If mirrored Then _a0 = Norm(a1) : _a1 = Norm(a0) Else _a0 = Norm(a0) : _a1 = Norm(a1)
        End Sub
    End Class

    Partial Public Class Circle
        Inherits Curve
        Private _c As Point3d, _r As Double
        Private _normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            _c = center : _normal = normal : _r = radius
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Dim a = New Point3d(_c.X + _r, _c.Y, _c.Z), b = New Point3d(_c.X - _r, _c.Y, _c.Z)
            Return New List(Of Seg) From {New Seg(a, b, 1), New Seg(b, a, 1)}
        End Function
        Friend Overrides Function ParamOf(i As Integer, t As Double) As Double
            Return (i + t) * Math.PI
        End Function
        Friend Overrides Sub Locate(param As Double, ByRef i As Integer, ByRef t As Double)
            Dim f = param / Math.PI
            i = If(f >= 1, 1, 0) : t = f - i
        End Sub
        Friend Overrides ReadOnly Property OffsetSense As Integer
            Get
                Return -1
            End Get
        End Property
        Friend Overrides Function FromSegs(segs As List(Of Seg), closed As Boolean) As Curve
            If closed AndAlso segs.Count = 2 AndAlso segs(0).IsArc Then
                Dim c = New Circle(segs(0).Center, _normal, segs(0).Radius)
                c.CopyEntityProps(Me)
                Return c
            End If
            Return MyBase.FromSegs(segs, closed)
        End Function
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return True
            End Get
        End Property
        Public Property Center As Point3d
            Get
                Return _c
            End Get
            Set(value As Point3d)
                WillChange()
                _c = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return _r
            End Get
            Set(value As Double)
                WillChange()
                _r = value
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
        ''' <summary>
        ''' Like the arc, a non-uniform scale is folded into one radius factor and the normal stays
        ''' as it was. AutoCAD throws eCannotScaleNonUniformly for a circle and transforms its
        ''' normal.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            _c = _c.TransformBy(transform) : _r *= transform.GetScale
        End Sub
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.Add(_c)
        End Sub
    End Class

    Public Enum Poly2dType
        SimplePoly = 0
        FitCurvePoly = 1
        QuadSplinePoly = 2
        CubicSplinePoly = 3
    End Enum
    Public Enum Poly3dType
        SimplePoly = 0
        QuadSplinePoly = 1
        CubicSplinePoly = 2
    End Enum

    ''' <summary>Old style 2D polyline; vertices kept inside the entity.</summary>
    Partial Public Class Polyline2d
        Inherits Curve
        Private _pts As New List(Of Point3d)
        Private _bulges As New List(Of Double)
        Private _closed As Boolean
        Private _elevation As Double
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The type, startWidth and endWidth arguments are ignored in this stub, and no Vertex2d
        ''' objects are created. AutoCAD keeps the type as the polyline's PolyType and the widths as
        ''' its default segment widths.
        ''' </summary>
        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean, startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            For i = 0 To vertices.Count - 1
                _pts.Add(vertices(i)) : _bulges.Add(If(bulges IsNot Nothing AndAlso i < bulges.Count, bulges(i), 0))
            Next
            _elevation = elevation : _closed = closed
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Dim res As New List(Of Seg), n = _pts.Count
            If n = 1 Then res.Add(New Seg(Pt(0), Pt(0), 0))
            If n < 2 Then Return res
            For i = 0 To If(_closed, n - 1, n - 2)
                res.Add(New Seg(Pt(i), Pt((i + 1) Mod n), _bulges(i)))
            Next
            Return res
        End Function
        Private Function Pt(i As Integer) As Point3d
            Return New Point3d(_pts(i).X, _pts(i).Y, _elevation)
        End Function
        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                WillChange()
                _closed = value
            End Set
        End Property
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return _closed
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return TotalLength
            End Get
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
        ''' <summary>
        ''' Bulges keep their sign even under a mirroring transform. The Polyline above and AutoCAD
        ''' both make the arcs follow the mirror.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            For i = 0 To _pts.Count - 1 : _pts(i) = Pt(i).TransformBy(transform) : Next
            If _pts.Count > 0 Then _elevation = _pts(0).Z
        End Sub
    End Class

    ''' <summary>3D polyline; vertices kept inside the entity.</summary>
    Partial Public Class Polyline3d
        Inherits Curve
        Private _pts As New List(Of Point3d)
        Private _closed As Boolean
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The type argument is ignored in this stub, and only the points and the closed flag are
        ''' kept. AutoCAD stores the type as the polyline's PolyType.
        ''' </summary>
        Public Sub New(type As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            _pts.AddRange(vertices) : _closed = closed
        End Sub
        Friend Overrides Function Segs() As List(Of Seg)
            Dim res As New List(Of Seg), n = _pts.Count
            If n = 1 Then res.Add(New Seg(_pts(0), _pts(0), 0))
            If n < 2 Then Return res
            For i = 0 To If(_closed, n - 1, n - 2)
                res.Add(New Seg(_pts(i), _pts((i + 1) Mod n), 0))
            Next
            Return res
        End Function
        Public Shadows Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                WillChange()
                _closed = value
            End Set
        End Property
        Friend Overrides ReadOnly Property IsClosedCurve As Boolean
            Get
                Return _closed
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return TotalLength
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            For i = 0 To _pts.Count - 1 : _pts(i) = _pts(i).TransformBy(transform) : Next
        End Sub
    End Class
End Namespace
