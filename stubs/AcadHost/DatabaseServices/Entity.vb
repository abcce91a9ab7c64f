' Stand-in for the CAD host (AutoCAD .NET API): Entity and Curve base classes with real geometry. Not the real product.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Enum LineWeight As Integer
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    Partial Public MustInherit Class Entity
        Inherits DBObject
        Private _layer As String = "0"
        Private _color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Private _linetype As String = "ByLayer"
        Private _lineWeight As LineWeight = LineWeight.ByLayer
        Private _ltScale As Double = 1
        Private _visible As Boolean = True
        <Transient> Private _highlighted As Boolean

        ''' <summary>Outline of the entity as line/arc segments (used for extents and intersections).</summary>
        Friend Overridable Function Outline() As List(Of Seg)
            Return New List(Of Seg)
        End Function
        Friend Overridable ReadOnly Property OutlineClosed As Boolean
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property Db As Database
            Get
                Return If(Database, HostApplicationServices.WorkingDatabase)
            End Get
        End Property

        Public Property Layer As String
            Get
                Return _layer
            End Get
            Set(value As String)
                WillChange()
                Dim d = Db
                If d IsNot Nothing AndAlso Not d.LayerTableId.IsNull Then
                    Dim lt = CType(d.LayerTableId.Target, LayerTable)
                    If Not lt.Has(value) Then Throw AcErr("KeyNotFound")
                    value = CType(lt(value).Target, LayerTableRecord).Name
                End If
                _layer = value
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Dim d = Db
                If d Is Nothing OrElse d.LayerTableId.IsNull Then Return ObjectId.Null
                Dim lt = CType(d.LayerTableId.Target, LayerTable)
                Return If(lt.Has(_layer), lt(_layer), ObjectId.Null)
            End Get
            Set(value As ObjectId)
                WillChange()
                _layer = CType(value.Target, LayerTableRecord).Name
            End Set
        End Property
        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                WillChange()
                _color = value
            End Set
        End Property
        Public Property ColorIndex As Integer
            Get
                Return _color.ColorIndex
            End Get
            Set(value As Integer)
                WillChange()
                _color = Color.FromColorIndex(If(value = 256, ColorMethod.ByLayer, If(value = 0, ColorMethod.ByBlock, ColorMethod.ByAci)), CShort(value))
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return _linetype
            End Get
            Set(value As String)
                WillChange()
                Dim d = Db
                If d IsNot Nothing AndAlso Not d.LinetypeTableId.IsNull Then
                    Dim lt = CType(d.LinetypeTableId.Target, LinetypeTable)
                    If Not lt.Has(value) Then Throw AcErr("KeyNotFound")
                    value = CType(lt(value).Target, LinetypeTableRecord).Name
                End If
                _linetype = value
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return _lineWeight
            End Get
            Set(value As LineWeight)
                WillChange()
                _lineWeight = value
            End Set
        End Property
        Public Property LinetypeScale As Double
            Get
                Return _ltScale
            End Get
            Set(value As Double)
                WillChange()
                _ltScale = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                WillChange()
                _visible = value
            End Set
        End Property
        Public ReadOnly Property BlockName As String
            Get
                Dim o = TryCast(OwnerId.Target, BlockTableRecord)
                Return If(o Is Nothing, "", o.Name)
            End Get
        End Property
        Friend ReadOnly Property IsHighlighted As Boolean
            Get
                Return _highlighted
            End Get
        End Property
        <Transient> Private _drawCount As Integer
        ''' <summary>Number of times the entity was drawn on request (there is no screen; the host counts the requests).</summary>
        Friend ReadOnly Property DrawCount As Integer
            Get
                Return _drawCount
            End Get
        End Property
        ''' <summary>
        ''' Only adds one to DrawCount and draws nothing, unlike AutoCAD, where Draw regenerates the
        ''' entity's graphics on screen.
        ''' </summary>
        Public Sub Draw()
            _drawCount += 1
        End Sub
        ''' <summary>
        ''' Only sets the flag that IsHighlighted reads, and Unhighlight below only clears it;
        ''' AutoCAD shows or removes the highlight on screen, which this stub does not.
        ''' </summary>
        Public Sub Highlight()
            _highlighted = True
        End Sub
        Public Sub Unhighlight()
            _highlighted = False
        End Sub

        Friend Sub CopyEntityProps(t As Entity)
            If t Is Nothing Then Return
            _layer = t._layer : _color = t._color : _linetype = t._linetype : _lineWeight = t._lineWeight : _ltScale = t._ltScale : _visible = t._visible
        End Sub

        Public Sub SetDatabaseDefaults()
            SetDatabaseDefaults(Db)
        End Sub
        ''' <summary>
        ''' Takes the layer from CLAYER but always resets colour, linetype, lineweight and linetype
        ''' scale to ByLayer and 1, unlike AutoCAD, which takes them from the database's current
        ''' settings (CECOLOR, CELTYPE, CELWEIGHT, CELTSCALE).
        ''' </summary>
        Public Sub SetDatabaseDefaults(d As Database)
            If d Is Nothing Then Return
            Dim cl = TryCast(d.Clayer.Target, LayerTableRecord)
            If cl IsNot Nothing Then _layer = cl.Name
            _color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
            _linetype = "ByLayer" : _lineWeight = LineWeight.ByLayer : _ltScale = 1
        End Sub

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Return SegTools.Extents(Outline())
            End Get
        End Property
        ''' <summary>The geometric extents; False for an entity that has none.</summary>
        Friend Function TryGetExtents(ByRef ext As Extents3d) As Boolean
            Try
                ext = GeometricExtents
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Overridable Sub TransformBy(transform As Matrix3d)
            Throw AcErr("NotApplicable")
        End Sub


        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw AcErr("NotApplicable")
        End Sub

        Public Overridable Sub GetStretchPoints(stretchPoints As Point3dCollection)
            For Each s In Outline()
                If Not stretchPoints.Contains(s.P0) Then stretchPoints.Add(s.P0)
                If Not stretchPoints.Contains(s.P1) Then stretchPoints.Add(s.P1)
            Next
        End Sub

        ''' <summary>
        ''' Both graphics system markers are ignored here, and whole outlines are intersected;
        ''' AutoCAD uses the markers to limit the intersection to particular subentities.
        ''' </summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            Dim res = SegTools.ChainIntersections(Outline(), OutlineClosed, intersectType = Intersect.ExtendThis OrElse intersectType = Intersect.ExtendBoth,
                                                  entityPointer.Outline(), entityPointer.OutlineClosed, intersectType = Intersect.ExtendArgument OrElse intersectType = Intersect.ExtendBoth)
            For Each p In res : points.Add(p) : Next
        End Sub
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As Long, otherGraphicSystemMarker As Long)
            IntersectWith(entityPointer, intersectType, points, New IntPtr(thisGraphicSystemMarker), New IntPtr(otherGraphicSystemMarker))
        End Sub
    End Class

    ''' <summary>Curves are chains of line/arc segments; the parameter of a chain is segment index + fraction
    ''' unless a curve type maps it otherwise (Line: distance, Arc/Circle: angle).</summary>
    Partial Public MustInherit Class Curve
        Inherits Entity

        Friend MustOverride Function Segs() As List(Of Seg)
        Friend Overrides Function Outline() As List(Of Seg)
            Return Segs()
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return Closed
            End Get
        End Property
        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCurve
            End Get
        End Property
        Friend Overridable ReadOnly Property IsClosedCurve As Boolean
            Get
                Dim s = Segs()
                Return s.Count > 0 AndAlso s(0).P0.DistanceTo(s(s.Count - 1).P1) < SegTools.Eps
            End Get
        End Property
        Friend Overridable Function ParamOf(i As Integer, t As Double) As Double
            Return i + t
        End Function
        Friend Overridable Sub Locate(param As Double, ByRef i As Integer, ByRef t As Double)
            Dim n = Segs().Count
            i = CInt(Math.Floor(param))
            If i >= n Then i = n - 1
            If i < 0 Then i = 0
            t = param - i
        End Sub
        ''' <summary>+1: positive offsets go to the left of the curve's direction; -1: to the right.</summary>
        Friend Overridable ReadOnly Property OffsetSense As Integer
            Get
                Return 1
            End Get
        End Property
        ''' <summary>Makes a curve of this kind (or a polyline) from segments.</summary>
        Friend Overridable Function FromSegs(segs As List(Of Seg), closed As Boolean) As Curve
            Return Polyline.FromSegs(segs, closed, Me)
        End Function

        Private Function CheckedSegs() As List(Of Seg)
            Dim s = Segs()
            If s.Count = 0 Then Throw AcErr("DegenerateGeometry")
            Return s
        End Function

        Public Overridable ReadOnly Property StartPoint As Point3d
            Get
                Return CheckedSegs()(0).P0
            End Get
        End Property
        Public Overridable ReadOnly Property EndPoint As Point3d
            Get
                Dim s = CheckedSegs()
                Return s(s.Count - 1).P1
            End Get
        End Property
        Public ReadOnly Property StartParam As Double
            Get
                Return ParamOf(0, 0)
            End Get
        End Property
        Public ReadOnly Property EndParam As Double
            Get
                Return ParamOf(CheckedSegs().Count - 1, 1)
            End Get
        End Property
        Friend ReadOnly Property TotalLength As Double
            Get
                Return Segs().Sum(Function(s) s.Length)
            End Get
        End Property

        Private Sub CheckParam(value As Double)
            If value < StartParam - 0.000001 OrElse value > EndParam + 0.000001 Then Throw AcErr("InvalidInput")
        End Sub

        Public Function GetPointAtParameter(value As Double) As Point3d
            CheckParam(value)
            Dim s = CheckedSegs(), i As Integer, t As Double
            Locate(value, i, t)
            Return s(i).PointAt(t)
        End Function

        ''' <summary>Index, fraction and distance from start of the curve point nearest to p.</summary>
        Private Sub Nearest(p As Point3d, ByRef bi As Integer, ByRef bt As Double, ByRef bd As Double)
            Dim s = CheckedSegs()
            bd = Double.MaxValue
            For i = 0 To s.Count - 1
                Dim t = s(i).ClosestFraction(p), d = s(i).PointAt(t).DistanceTo(p)
                If d < bd - SegTools.Eps Then bd = d : bi = i : bt = t
            Next
        End Sub

        Public Function GetParameterAtPoint(point As Point3d) As Double
            Dim i As Integer, t, d As Double
            Nearest(point, i, t, d)
            If d > 0.0001 Then Throw AcErr("InvalidInput")
            Return ParamOf(i, t)
        End Function

        Public Function GetDistanceAtParameter(value As Double) As Double
            CheckParam(value)
            Dim s = CheckedSegs(), i As Integer, t As Double
            Locate(value, i, t)
            Dim d = 0.0
            For k = 0 To i - 1 : d += s(k).Length : Next
            Return d + s(i).Length * t
        End Function

        Public Function GetParameterAtDistance(dist As Double) As Double
            Dim s = CheckedSegs()
            If dist < -SegTools.Eps OrElse dist > TotalLength + 0.000001 Then Throw AcErr("InvalidInput")
            Dim acc = 0.0
            For i = 0 To s.Count - 1
                Dim l = s(i).Length
                If dist <= acc + l OrElse i = s.Count - 1 Then Return ParamOf(i, If(l = 0, 0, Math.Min(1, Math.Max(0, (dist - acc) / l))))
                acc += l
            Next
            Return EndParam
        End Function

        Public Function GetPointAtDist(value As Double) As Point3d
            Return GetPointAtParameter(GetParameterAtDistance(value))
        End Function

        Public Function GetDistAtPoint(point As Point3d) As Double
            Return GetDistanceAtParameter(GetParameterAtPoint(point))
        End Function

        Public Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim s = CheckedSegs(), i As Integer, t, d As Double
            Nearest(givenPoint, i, t, d)
            Dim best = s(i).PointAt(t)
            If extend AndAlso Not Closed Then
                ' the open ends run on along their carriers
                For Each k In {0, s.Count - 1}
                    Dim f = s(k).FractionOf(givenPoint)
                    If (k = 0 AndAlso f < 0) OrElse (k = s.Count - 1 AndAlso f > 1) Then
                        Dim q = s(k).PointAt(f)
                        If q.DistanceTo(givenPoint) < best.DistanceTo(givenPoint) Then best = q
                    End If
                Next
            End If
            Return best
        End Function

        ''' <summary>
        ''' The direction is ignored and the plain closest point is returned, unlike AutoCAD, which
        ''' finds the closest point with the curve projected onto the plane whose normal is the
        ''' direction.
        ''' </summary>
        Public Function GetClosestPointTo(givenPoint As Point3d, direction As Vector3d, extend As Boolean) As Point3d
            Return GetClosestPointTo(givenPoint, extend)
        End Function

        Public Function GetFirstDerivative(value As Double) As Vector3d
            Dim s = CheckedSegs(), i As Integer, t As Double
            Locate(value, i, t)
            Dim k = ParamOf(i, 1) - ParamOf(i, 0)
            Return s(i).TangentAt(t) / If(k = 0, 1, k)
        End Function
        Public Function GetFirstDerivative(point As Point3d) As Vector3d
            Return GetFirstDerivative(GetParameterAtPoint(point))
        End Function

        ''' <summary>Area enclosed by the curve (open curves are closed by their chord).</summary>
        Public Overridable ReadOnly Property Area As Double
            Get
                Return Math.Abs(SignedArea)
            End Get
        End Property
        Friend ReadOnly Property SignedArea As Double
            Get
                Dim s = Segs()
                If s.Count = 0 Then Return 0
                Dim a = s.Sum(Function(x) x.AreaTerm)
                If s(0).P0.DistanceTo(s(s.Count - 1).P1) > SegTools.Eps Then a += New Seg(s(s.Count - 1).P1, s(0).P0, 0).AreaTerm
                Return a
            End Get
        End Property

        Public Overridable Function GetOffsetCurves(offsetDist As Double) As DBObjectCollection
            Dim res As New DBObjectCollection
            Dim segsOff = SegTools.OffsetChain(CheckedSegs(), Closed, offsetDist * OffsetSense)
            If segsOff.Count = 0 Then Return res
            If Closed Then
                ' an inward offset larger than the area allows turns the outline over: no result
                Dim a0 = SignedArea, a1 = LoopTools.SignedArea(segsOff)
                If Math.Sign(a0) <> Math.Sign(a1) OrElse Math.Abs(a1) < SegTools.Eps Then Return res
            End If
            res.Add(FromSegs(segsOff, Closed))
            Return res
        End Function

        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim ps As New DoubleCollection
            For Each p In points : ps.Add(GetParameterAtPoint(GetClosestPointTo(p, False))) : Next
            Return GetSplitCurves(ps)
        End Function

        Public Function GetSplitCurves(parameters As DoubleCollection) As DBObjectCollection
            Dim s = CheckedSegs()
            Dim st = StartParam, en = EndParam
            Dim sorted = parameters.Where(Function(p) p >= st - SegTools.Eps AndAlso p <= en + SegTools.Eps).
                Select(Function(p) If(Closed AndAlso p >= en - SegTools.Eps, st, Math.Max(st, Math.Min(en, p)))).OrderBy(Function(p) p).ToList
            Dim ps As New List(Of Double)
            For Each p In sorted
                If ps.Count = 0 OrElse p - ps(ps.Count - 1) > SegTools.Eps Then ps.Add(p)
            Next
            Dim res As New DBObjectCollection
            If Closed Then
                ' a closed curve is cut at every parameter; the last piece runs over the start
                If ps.Count = 0 Then Return res
                For k = 0 To ps.Count - 1
                    Dim a = ps(k), b = ps((k + 1) Mod ps.Count)
                    Dim piece = If(b > a, Range(a, b), Range(a, en).Concat(Range(st, b)).ToList)
                    If piece.Count > 0 Then res.Add(FromSegs(piece, False))
                Next
                Return res
            End If
            ps.Insert(0, StartParam) : ps.Add(EndParam)
            For k = 0 To ps.Count - 2
                If ps(k + 1) - ps(k) < SegTools.Eps Then Continue For
                Dim piece = Range(ps(k), ps(k + 1))
                If piece.Count > 0 Then res.Add(FromSegs(piece, False))
            Next
            Return res
        End Function

        ''' <summary>Segments between two parameters.</summary>
        Private Function Range(p0 As Double, p1 As Double) As List(Of Seg)
            Dim s = Segs(), i0, i1 As Integer, t0, t1 As Double
            Locate(p0, i0, t0) : Locate(p1, i1, t1)
            Dim res As New List(Of Seg)
            For i = i0 To i1
                Dim a = If(i = i0, t0, 0), b = If(i = i1, t1, 1)
                If b - a > SegTools.Eps Then res.Add(s(i).SubSeg(a, b))
            Next
            Return res
        End Function

        Public Overridable Sub ReverseCurve()
            Throw AcErr("NotApplicable")
        End Sub

        ''' <summary>Polylines explode into lines and arcs; single lines, arcs and circles cannot be exploded.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            If TypeOf Me Is Line OrElse TypeOf Me Is Arc OrElse TypeOf Me Is Circle Then Throw AcErr("NotApplicable")
            For Each s In CheckedSegs()
                entitySet.Add(Polyline.SegToEntity(s, Me))
            Next
        End Sub
    End Class
End Namespace
