' Stand-in for the CAD host (AutoCAD .NET API): points, texts, attributes, block references, viewports, hyperlinks. Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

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
    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
        BaseCenter = 11
        BaseRight = 12
        BaseAlign = 13
        BottomAlign = 14
        MiddleAlign = 15
        TopAlign = 16
        BaseFit = 17
        BottomFit = 18
        MiddleFit = 19
        TopFit = 20
        BaseMid = 21
        BottomMid = 22
        MiddleMid = 23
        TopMid = 24
    End Enum

    Partial Public Class DBPoint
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
        Friend Overrides Function Outline() As List(Of Seg)
            Return New List(Of Seg) From {New Seg(_p, _p, 0)}
        End Function
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            _p = _p.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>Single line text. Extents use an average character width of 0.6 x height (no font metrics).</summary>
    Partial Public Class DBText
        Inherits Entity
        Private _pos, _align As Point3d
        Private _text As String = ""
        Private _height As Double = 2.5
        Private _rot As Double
        Private _wf As Double = 1
        Private _oblique As Double
        Private _hm As TextHorizontalMode
        Private _vm As TextVerticalMode
        Private _styleId As ObjectId
        Public Sub New()
        End Sub
        ''' <summary>Left end of the base line; for other justifications it follows from the alignment point.</summary>
        Public Property Position As Point3d
            Get
                ' For justified text other than Align and Fit, this stub derives Position from
                ' AlignmentPoint on every read, so a value set through Position is not seen.
                ' AutoCAD instead returns the stored position until AdjustAlignment recomputes it.
                If IsLeftBase OrElse _hm = TextHorizontalMode.TextAlign OrElse _hm = TextHorizontalMode.TextFit Then Return _pos
                Return FromAlignment()
            End Get
            Set(value As Point3d)
                WillChange()
                _pos = value
            End Set
        End Property
        Private ReadOnly Property IsLeftBase As Boolean
            Get
                Return _hm = TextHorizontalMode.TextLeft AndAlso _vm = TextVerticalMode.TextBase
            End Get
        End Property
        Private Function FromAlignment() As Point3d
            Dim w = TextWidth
            Dim dx = If(_hm = TextHorizontalMode.TextRight, -w, If(_hm = TextHorizontalMode.TextLeft, 0, -w / 2))
            Dim dy = If(_vm = TextVerticalMode.TextTop, -_height, If(_vm = TextVerticalMode.TextVerticalMid OrElse _hm = TextHorizontalMode.TextMid, -_height / 2, If(_vm = TextVerticalMode.TextBottom, 0.2 * _height, 0)))
            Dim c = Math.Cos(_rot), s = Math.Sin(_rot)
            Return New Point3d(_align.X + dx * c - dy * s, _align.Y + dx * s + dy * c, _align.Z)
        End Function
        Public Property AlignmentPoint As Point3d
            Get
                Return If(_hm = TextHorizontalMode.TextLeft AndAlso _vm = TextVerticalMode.TextBase, _pos, _align)
            End Get
            Set(value As Point3d)
                WillChange()
                _align = value
            End Set
        End Property
        Public Property TextString As String
            Get
                Return _text
            End Get
            Set(value As String)
                WillChange()
                _text = If(value, "")
            End Set
        End Property
        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                WillChange()
                _height = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return _rot
            End Get
            Set(value As Double)
                WillChange()
                _rot = value
            End Set
        End Property
        Public Property WidthFactor As Double
            Get
                Return _wf
            End Get
            Set(value As Double)
                WillChange()
                _wf = value
            End Set
        End Property
        Public Property Oblique As Double
            Get
                Return _oblique
            End Get
            Set(value As Double)
                WillChange()
                _oblique = value
            End Set
        End Property
        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return _hm
            End Get
            Set(value As TextHorizontalMode)
                WillChange()
                _hm = value
            End Set
        End Property
        Public Property VerticalMode As TextVerticalMode
            Get
                Return _vm
            End Get
            Set(value As TextVerticalMode)
                WillChange()
                _vm = value
            End Set
        End Property
        Public Property TextStyleId As ObjectId
            Get
                Return _styleId
            End Get
            Set(value As ObjectId)
                WillChange()
                _styleId = value
            End Set
        End Property
        Public Sub AdjustAlignment(db As Database)
            WillChange()
            ' The db argument is ignored. The position derived from the alignment point is stored
            ' as is, and no text style or font metrics are consulted as in AutoCAD.
            _pos = Position
        End Sub
        Friend ReadOnly Property TextWidth As Double
            Get
                Return 0.6 * _height * _wf * _text.Length
            End Get
        End Property
        Friend Overrides Function Outline() As List(Of Seg)
            Dim c = Math.Cos(_rot), s = Math.Sin(_rot), w = TextWidth, h = _height, p = Position
            Dim pts = {New Point3d(p.X, p.Y, p.Z), New Point3d(p.X + w * c, p.Y + w * s, p.Z),
                       New Point3d(p.X + w * c - h * s, p.Y + w * s + h * c, p.Z), New Point3d(p.X - h * s, p.Y + h * c, p.Z)}
            Return Enumerable.Range(0, 4).Select(Function(i) New Seg(pts(i), pts((i + 1) Mod 4), 0)).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            Dim dirPt = New Point3d(_pos.X + Math.Cos(_rot), _pos.Y + Math.Sin(_rot), _pos.Z).TransformBy(transform)
            _pos = _pos.TransformBy(transform) : _align = _align.TransformBy(transform)
            _rot = Math.Atan2(dirPt.Y - _pos.Y, dirPt.X - _pos.X)
            If _rot < 0 Then _rot += 2 * Math.PI
            _height *= transform.GetScale
        End Sub
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.Add(If(_hm = TextHorizontalMode.TextLeft AndAlso _vm = TextVerticalMode.TextBase, _pos, _align))
        End Sub
    End Class

    Partial Public Class MText
        Inherits Entity
        Private _loc As Point3d
        Private _contents As String = ""
        Private _height As Double = 2.5
        Private _width As Double
        Private _rot As Double
        Private _att As AttachmentPoint = AttachmentPoint.TopLeft
        Private _styleId As ObjectId
        Public Sub New()
        End Sub
        Public Property Location As Point3d
            Get
                Return _loc
            End Get
            Set(value As Point3d)
                WillChange()
                _loc = value
            End Set
        End Property
        Public Property Contents As String
            Get
                Return _contents
            End Get
            Set(value As String)
                WillChange()
                _contents = If(value, "")
            End Set
        End Property
        ''' <summary>Contents without formatting codes; \P becomes a line break.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim t = _contents.Replace("\P", vbCrLf)
                t = System.Text.RegularExpressions.Regex.Replace(t, "\\[A-Za-z][^;\\{}]*;", "")
                Return t.Replace("{", "").Replace("}", "")
            End Get
        End Property
        Public Property TextHeight As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                WillChange()
                _height = value
            End Set
        End Property
        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                WillChange()
                _width = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return _rot
            End Get
            Set(value As Double)
                WillChange()
                _rot = value
            End Set
        End Property
        Public Property Attachment As AttachmentPoint
            Get
                Return _att
            End Get
            Set(value As AttachmentPoint)
                WillChange()
                _att = value
            End Set
        End Property
        Public Property TextStyleId As ObjectId
            Get
                Return _styleId
            End Get
            Set(value As ObjectId)
                WillChange()
                _styleId = value
            End Set
        End Property
        Private ReadOnly Property Lines As String()
            Get
                Return Text.Split({vbCrLf}, StringSplitOptions.None)
            End Get
        End Property
        Public ReadOnly Property ActualWidth As Double
            Get
                ' The width is estimated from the longest line's character count at 0.6 × height
                ' per character, and is never less than the set Width; AutoCAD measures it from
                ' font metrics. For example, "ABCD" at height 2.5 with Width 0 gives 4 × 0.6 × 2.5
                ' = 6.
                Return Math.Max(_width, Lines.Max(Function(l) l.Length) * 0.6 * _height)
            End Get
        End Property
        Public ReadOnly Property ActualHeight As Double
            Get
                ' Lines come only from \P breaks: text is not wrapped at Width as AutoCAD wraps
                ' it, so a long line still counts once. Spacing is fixed at 1.6667 × height; three
                ' lines at height 2.5 give 2.5 × (1 + 2 × 1.6667) ≈ 10.83.
                Return _height * (1 + (Lines.Length - 1) * 1.6667)
            End Get
        End Property
        Friend Overrides Function Outline() As List(Of Seg)
            Dim w = ActualWidth, h = ActualHeight, n = CInt(_att)
            Dim col = If(n <= 9, (n - 1) Mod 3, 0), row = If(n <= 9, (n - 1) \ 3, 0)
            Dim x0 = -col * w / 2, y0 = -h + row * h / 2
            Dim c = Math.Cos(_rot), s = Math.Sin(_rot)
            Dim loc = _loc
            Dim corner = Function(x As Double, y As Double) New Point3d(loc.X + (x0 + x) * c - (y0 + y) * s, loc.Y + (x0 + x) * s + (y0 + y) * c, loc.Z)
            Dim pts = {corner(0, 0), corner(w, 0), corner(w, h), corner(0, h)}
            Return Enumerable.Range(0, 4).Select(Function(i) New Seg(pts(i), pts((i + 1) Mod 4), 0)).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            Dim dirPt = New Point3d(_loc.X + Math.Cos(_rot), _loc.Y + Math.Sin(_rot), _loc.Z).TransformBy(transform)
            _loc = _loc.TransformBy(transform)
            _rot = Math.Atan2(dirPt.Y - _loc.Y, dirPt.X - _loc.X)
            Dim sc = transform.GetScale
            _height *= sc : _width *= sc
        End Sub
    End Class

    Partial Public Class AttributeDefinition
        Inherits DBText
        Private _tag As String = ""
        Private _prompt As String = ""
        Private _constant, _invisible, _preset, _lockPos As Boolean
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Me.Position = position : TextString = text : _tag = tag : _prompt = prompt : TextStyleId = style
        End Sub
        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                WillChange()
                _tag = value
            End Set
        End Property
        Public Property Prompt As String
            Get
                Return _prompt
            End Get
            Set(value As String)
                WillChange()
                _prompt = value
            End Set
        End Property
        Public Property Constant As Boolean
            Get
                Return _constant
            End Get
            Set(value As Boolean)
                WillChange()
                _constant = value
            End Set
        End Property
        Public Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                WillChange()
                _invisible = value
            End Set
        End Property
        Public Property Preset As Boolean
            Get
                Return _preset
            End Get
            Set(value As Boolean)
                WillChange()
                _preset = value
            End Set
        End Property
        Public Property LockPositionInBlock As Boolean
            Get
                Return _lockPos
            End Get
            Set(value As Boolean)
                WillChange()
                _lockPos = value
            End Set
        End Property
    End Class

    Partial Public Class AttributeReference
        Inherits DBText
        Private _tag As String = ""
        Private _invisible, _constant, _lockPos As Boolean
        Public Sub New()
        End Sub
        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                WillChange()
                _tag = value
            End Set
        End Property
        Public Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                WillChange()
                _invisible = value
            End Set
        End Property
        Public ReadOnly Property IsConstant As Boolean
            Get
                Return _constant
            End Get
        End Property
        Public Property LockPositionInBlock As Boolean
            Get
                Return _lockPos
            End Get
            Set(value As Boolean)
                WillChange()
                _lockPos = value
            End Set
        End Property
        ''' <summary>Takes tag, text and text properties of the definition, placed by the block transform.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            WillChange()
            CopyEntityProps(attDef)
            _tag = attDef.Tag : _invisible = attDef.Invisible : _constant = attDef.Constant : _lockPos = attDef.LockPositionInBlock
            TextString = attDef.TextString : Height = attDef.Height : Rotation = attDef.Rotation : WidthFactor = attDef.WidthFactor
            Oblique = attDef.Oblique : HorizontalMode = attDef.HorizontalMode : VerticalMode = attDef.VerticalMode
            TextStyleId = attDef.TextStyleId : Position = attDef.Position : AlignmentPoint = attDef.AlignmentPoint
            TransformBy(blockTransform)
        End Sub
    End Class

    ''' <summary>The attribute references of a block reference (ids).</summary>
    Partial Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly _owner As BlockReference
        Friend Sub New(owner As BlockReference)
            _owner = owner
        End Sub
        Private Function Live() As List(Of ObjectId)
            Return _owner.AttIds.Where(Function(i) i.IsValid AndAlso Not i.IsErased).ToList
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Live.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Live()(index)
            End Get
        End Property
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            If _owner.Database Is Nothing Then Throw AcErr("NotInDatabase")
            _owner.WillChange()
            Dim id = _owner.Database.AddObject(attribute, _owner.ObjectId, False)
            _owner.AttIds.Add(id)
            _owner.Database.FireAppended(attribute)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class DynamicBlockReferenceProperty
        Private _name As String = ""
        Private _value As Object
        Private _readOnly As Boolean
        Private _allowed As New List(Of Object)
        Friend Sub New()
        End Sub
        Friend Sub New(name As String, value As Object, isReadOnly As Boolean, allowed As IEnumerable(Of Object))
            _name = name : _value = value : _readOnly = isReadOnly
            If allowed IsNot Nothing Then _allowed.AddRange(allowed)
        End Sub
        Friend Function Copy() As DynamicBlockReferenceProperty
            Return New DynamicBlockReferenceProperty(_name, _value, _readOnly, _allowed)
        End Function
        Public ReadOnly Property PropertyName As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
        End Property
        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(v As Object)
                If _readOnly Then Throw AcErr("NotApplicable")
                If _allowed.Count > 0 AndAlso Not _allowed.Any(Function(a) Object.Equals(a?.ToString, v?.ToString)) Then Throw AcErr("InvalidInput")
                ' Only the value is stored. The reference's geometry and BlockTableRecord stay
                ' unchanged, whereas AutoCAD moves the reference to an anonymous block when a
                ' dynamic value changes.
                _value = v
            End Set
        End Property
    End Class

    Partial Public Class DynamicBlockReferencePropertyCollection
        Inherits ObjectModel.Collection(Of DynamicBlockReferenceProperty)
        Friend Sub New(items As IEnumerable(Of DynamicBlockReferenceProperty))
            For Each i In items : Add(i) : Next
        End Sub
    End Class

    Partial Public Class HyperLink
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property SubLocation As String = ""
        Public Sub New()
        End Sub
    End Class

    Partial Public Class HyperLinkCollection
        Inherits ObjectModel.Collection(Of HyperLink)
        Friend Sub New(items As List(Of HyperLink))
            MyBase.New(items)
        End Sub
    End Class

    Partial Public Class BlockReference
        Inherits Entity
        Private _pos As Point3d
        Private _blockId As ObjectId
        Private _rot As Double
        Private _scale As New Scale3d(1, 1, 1)
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _atts As New List(Of ObjectId)
        Private _links As New List(Of HyperLink)
        Private _dyn As New List(Of DynamicBlockReferenceProperty)

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            _pos = position : _blockId = blockTableRecord
        End Sub
        Private Sub New()
        End Sub
        Friend ReadOnly Property AttIds As List(Of ObjectId)
            Get
                Return _atts
            End Get
        End Property
        Public Property Position As Point3d
            Get
                Return _pos
            End Get
            Set(value As Point3d)
                WillChange()
                _pos = value
            End Set
        End Property
        Public Property BlockTableRecord As ObjectId
            Get
                Return _blockId
            End Get
            Set(value As ObjectId)
                WillChange()
                _blockId = value
            End Set
        End Property
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                ' This is always the same id as BlockTableRecord here. In AutoCAD the two differ
                ' once dynamic property changes have switched the reference to an anonymous block.
                Return _blockId
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Dim b = TryCast(_blockId.Target, BlockTableRecord)
                Return If(b Is Nothing, "", b.Name)
            End Get
        End Property
        Public Property Rotation As Double
            Get
                Return _rot
            End Get
            Set(value As Double)
                WillChange()
                _rot = value
            End Set
        End Property
        Public Property ScaleFactors As Scale3d
            Get
                Return _scale
            End Get
            Set(value As Scale3d)
                WillChange()
                _scale = value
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
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                WillChange()
                Return New HyperLinkCollection(_links)
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Dim b = TryCast(_blockId.Target, BlockTableRecord)
                Return b IsNot Nothing AndAlso b.IsDynamicBlock
            End Get
        End Property
        ''' <summary>The reference's values of the block's dynamic parameters (starting from the block's defaults).</summary>
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Dim b = TryCast(_blockId.Target, BlockTableRecord)
                If b IsNot Nothing Then
                    For Each d In b.DynamicDefinitions
                        If Not _dyn.Any(Function(x) x.PropertyName = d.PropertyName) Then
                            WillChange()
                            _dyn.Add(d.Copy)
                        End If
                    Next
                End If
                WillChange()
                Return New DynamicBlockReferencePropertyCollection(_dyn)
            End Get
        End Property
        ''' <summary>Block coordinates -> world: move by -origin, scale, rotate, move to the position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim b = TryCast(_blockId.Target, BlockTableRecord)
                Dim origin = If(b Is Nothing, Point3d.Origin, b.Origin)
                Dim sc = New Matrix3d(New Double() {_scale.X, 0, 0, 0, 0, _scale.Y, 0, 0, 0, 0, _scale.Z, 0, 0, 0, 0, 1})
                ' Normal is not part of this matrix, so a reference whose normal is not the Z axis
                ' is placed as if it lay in the XY plane; AutoCAD's BlockTransform includes the
                ' normal.
                Return Matrix3d.Displacement(_pos.GetAsVector) * Matrix3d.Rotation(_rot, Vector3d.ZAxis, Point3d.Origin) * sc * Matrix3d.Displacement(origin.GetAsVector.Negate)
            End Get
        End Property
        ''' <summary>The block's entities (not attribute definitions) as copies placed in the world.</summary>
        Private Function PlacedEntities() As List(Of Entity)
            Dim res As New List(Of Entity)
            Dim b = TryCast(_blockId.Target, BlockTableRecord)
            If b Is Nothing Then Return res
            Dim m = BlockTransform
            For Each i In b
                Dim e = TryCast(i.Target, Entity)
                If e Is Nothing OrElse (TypeOf e Is AttributeDefinition AndAlso Not CType(e, AttributeDefinition).Constant) Then Continue For
                Dim c = CType(e.Clone(), Entity)
                c.TransformBy(m)
                res.Add(c)
            Next
            Return res
        End Function
        Friend Overrides Function Outline() As List(Of Seg)
            Dim res As New List(Of Seg)
            For Each e In PlacedEntities() : res.AddRange(e.Outline()) : Next
            Return res
        End Function
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As Extents3d, has As Boolean
                For Each e In PlacedEntities()
                    Try
                        Dim x = e.GeometricExtents
                        If has Then ext.AddExtents(x) Else ext = x : has = True
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' entities without extents do not count
                    End Try
                Next
                For Each a In AttributeCollection
                    Dim ar = CType(a.Target, AttributeReference)
                    If ar.Invisible OrElse ar.TextString = "" Then Continue For
                    Dim x = ar.GeometricExtents
                    If has Then ext.AddExtents(x) Else ext = x : has = True
                Next
                If Not has Then Throw AcErr("InvalidExtents")
                Return ext
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            Dim dirPt = New Point3d(_pos.X + Math.Cos(_rot), _pos.Y + Math.Sin(_rot), _pos.Z).TransformBy(transform)
            _pos = _pos.TransformBy(transform)
            _rot = Math.Atan2(dirPt.Y - _pos.Y, dirPt.X - _pos.X)
            If _rot < 0 Then _rot += 2 * Math.PI
            Dim sc = transform.GetScale
            _scale = New Scale3d(_scale.X * sc, _scale.Y * sc, _scale.Z * sc)
            For Each a In AttributeCollection
                Dim ar = CType(a.Target, AttributeReference)
                ar.WillChange()
                ar.TransformBy(transform)
            Next
        End Sub
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            ' AutoCAD's Explode returns the block's attribute definitions and drops the
            ' references' values. Here, non-constant attribute definitions are left out, and each
            ' visible attribute reference becomes a DBText that keeps its text and placement.
            For Each e In PlacedEntities() : entitySet.Add(e) : Next
            For Each a In AttributeCollection
                Dim ar = CType(a.Target, AttributeReference)
                If ar.Invisible Then Continue For
                Dim t As New DBText
                t.CopyEntityProps(ar)
                t.TextString = ar.TextString : t.Height = ar.Height : t.Rotation = ar.Rotation : t.WidthFactor = ar.WidthFactor
                t.HorizontalMode = ar.HorizontalMode : t.VerticalMode = ar.VerticalMode : t.Position = ar.Position : t.AlignmentPoint = ar.AlignmentPoint
                entitySet.Add(t)
            Next
        End Sub
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.Add(_pos)
        End Sub
        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each a In _atts
                If a.IsValid AndAlso a.IsErased <> erasing Then CType(a.Target, DBObject).Erase(erasing)
            Next
        End Sub
    End Class

    Public Enum StandardScaleType
        ScaleToFit = 0
        CustomScale = 1
        Scale1To1 = 2
    End Enum

    Partial Public Class Viewport
        Inherits Entity
        Private _center As Point3d
        Private _w As Double = 100
        Private _h As Double = 100
        Private _viewCenter As Point2d
        Private _viewHeight As Double = 100
        Private _on As Boolean = True
        Private _std As StandardScaleType = StandardScaleType.CustomScale
        Private _frozenLayers As New List(Of ObjectId)
        <Transient> Private _displayUpdates As Integer
        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            WillChange()
            While layerIds.MoveNext
                Dim id = CType(layerIds.Current, ObjectId)
                If Not _frozenLayers.Contains(id) Then _frozenLayers.Add(id)
            End While
        End Sub
        Public Sub ThawLayersInViewport(layerIds As IEnumerator)
            WillChange()
            While layerIds.MoveNext
                _frozenLayers.Remove(CType(layerIds.Current, ObjectId))
            End While
        End Sub
        Public Function IsLayerFrozenInViewport(layerId As ObjectId) As Boolean
            Return _frozenLayers.Contains(layerId)
        End Function
        ''' <summary>Requests a redraw of the viewport (counted; there is no screen).</summary>
        Public Sub UpdateDisplay()
            _displayUpdates += 1
        End Sub
        Public Sub New()
        End Sub
        Public Property CenterPoint As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                WillChange()
                _center = value
            End Set
        End Property
        Public Property Width As Double
            Get
                Return _w
            End Get
            Set(value As Double)
                WillChange()
                _w = value
            End Set
        End Property
        Public Property Height As Double
            Get
                Return _h
            End Get
            Set(value As Double)
                WillChange()
                _h = value
            End Set
        End Property
        Public Property ViewCenter As Point2d
            Get
                Return _viewCenter
            End Get
            Set(value As Point2d)
                WillChange()
                _viewCenter = value
            End Set
        End Property
        Public Property ViewHeight As Double
            Get
                Return _viewHeight
            End Get
            Set(value As Double)
                WillChange()
                _viewHeight = value
            End Set
        End Property
        ''' <summary>Paper units per model unit: Height / ViewHeight.</summary>
        Public Property CustomScale As Double
            Get
                Return If(_viewHeight = 0, 1, _h / _viewHeight)
            End Get
            Set(value As Double)
                WillChange()
                _viewHeight = _h / value
                _std = StandardScaleType.CustomScale
            End Set
        End Property
        Public Property StandardScale As StandardScaleType
            Get
                Return _std
            End Get
            Set(value As StandardScaleType)
                WillChange()
                _std = value
                If value = StandardScaleType.Scale1To1 Then _viewHeight = _h
            End Set
        End Property
        Public Property [On] As Boolean
            Get
                Return _on
            End Get
            Set(value As Boolean)
                WillChange()
                _on = value
            End Set
        End Property
        ''' <summary>1-based number of the viewport within its layout (the first one is the paper space viewport).</summary>
        Public ReadOnly Property Number As Integer
            Get
                Dim b = TryCast(OwnerId.Target, BlockTableRecord)
                If b Is Nothing OrElse Not _on Then Return -1
                Dim n = 0
                For Each i In b
                    If TypeOf i.Target Is Viewport Then
                        n += 1
                        If i = ObjectId Then Return n
                    End If
                Next
                Return -1
            End Get
        End Property
        Friend Overrides Function Outline() As List(Of Seg)
            Dim x0 = _center.X - _w / 2, x1 = _center.X + _w / 2, y0 = _center.Y - _h / 2, y1 = _center.Y + _h / 2, z = _center.Z
            Dim pts = {New Point3d(x0, y0, z), New Point3d(x1, y0, z), New Point3d(x1, y1, z), New Point3d(x0, y1, z)}
            Return Enumerable.Range(0, 4).Select(Function(i) New Seg(pts(i), pts((i + 1) Mod 4), 0)).ToList
        End Function
        Friend Overrides ReadOnly Property OutlineClosed As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides Sub TransformBy(transform As Matrix3d)
            WillChange()
            _center = _center.TransformBy(transform)
            Dim sc = transform.GetScale
            _w *= sc : _h *= sc
        End Sub
    End Class
End Namespace
