' Stand-in for the CAD host (AutoCAD .NET API): transparency, materials, drawing extents, layout manager. Not the real product.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class Entity
        Private _transparency As New Transparency(TransparencyMethod.ByLayer)
        Private _materialId As ObjectId
        Public Property Transparency As Transparency
            Get
                Return _transparency
            End Get
            Set(value As Transparency)
                WillChange()
                _transparency = value
            End Set
        End Property
        Public Property MaterialId As ObjectId
            Get
                Return _materialId
            End Get
            Set(value As ObjectId)
                WillChange()
                _materialId = value
            End Set
        End Property
        ''' <summary>Takes layer, colour, linetype, linetype scale, lineweight, visibility, transparency and material of another entity.</summary>
        Public Sub SetPropertiesFrom(entity As Entity)
            WillChange()
            CopyEntityProps(entity)
            _transparency = entity._transparency : _materialId = entity._materialId
        End Sub
    End Class

    Partial Public Class LayerTableRecord
        Private _transparency As New Transparency(CByte(255))
        Public Property Transparency As Transparency
            Get
                Return _transparency
            End Get
            Set(value As Transparency)
                WillChange()
                _transparency = value
            End Set
        End Property
    End Class

    Partial Public Class TextStyleTableRecord
        Private _xScale As Double = 1
        ''' <summary>Width factor of the style.</summary>
        Public Property XScale As Double
            Get
                Return _xScale
            End Get
            Set(value As Double)
                WillChange()
                _xScale = value
            End Set
        End Property
    End Class

    Partial Public Class MaterialMap
        Public Sub New()
        End Sub
    End Class

    Partial Public Class MaterialColor
        Private _method As Autodesk.AutoCAD.GraphicsInterface.Method
        Private _factor As Double
        Private _color As EntityColor
        Private Sub New()
        End Sub
        Public Sub New(method As Autodesk.AutoCAD.GraphicsInterface.Method, factor As Double, color As EntityColor)
            _method = method : _factor = factor : _color = color
        End Sub
        Public ReadOnly Property Method As Autodesk.AutoCAD.GraphicsInterface.Method
            Get
                Return _method
            End Get
        End Property
        Public ReadOnly Property Color As EntityColor
            Get
                Return _color
            End Get
        End Property
    End Class

    Partial Public Class MaterialDiffuseComponent
        Private _color As MaterialColor
        Private _map As MaterialMap
        Private Sub New()
        End Sub
        Public Sub New(color As MaterialColor, map As MaterialMap)
            _color = color : _map = map
        End Sub
        Public ReadOnly Property Color As MaterialColor
            Get
                Return _color
            End Get
        End Property
        Public ReadOnly Property Map As MaterialMap
            Get
                Return _map
            End Get
        End Property
    End Class

    Partial Public Class MaterialOpacityComponent
        Private _pct As Double
        Private _map As MaterialMap
        Private Sub New()
        End Sub
        Public Sub New(percentage As Double, map As MaterialMap)
            _pct = percentage : _map = map
        End Sub
        Public ReadOnly Property Percentage As Double
            Get
                Return _pct
            End Get
        End Property
        Public ReadOnly Property Map As MaterialMap
            Get
                Return _map
            End Get
        End Property
    End Class

    Partial Public Class Material
        Inherits DBObject
        Private _name As String = ""
        Private _diffuse As MaterialDiffuseComponent
        Private _opacity As MaterialOpacityComponent
        Public Sub New()
        End Sub
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                WillChange()
                _name = value
            End Set
        End Property
        Public Property Diffuse As MaterialDiffuseComponent
            Get
                Return _diffuse
            End Get
            Set(value As MaterialDiffuseComponent)
                WillChange()
                _diffuse = value
            End Set
        End Property
        Public Property Opacity As MaterialOpacityComponent
            Get
                Return _opacity
            End Get
            Set(value As MaterialOpacityComponent)
                WillChange()
                _opacity = value
            End Set
        End Property
    End Class

    Partial Public Class Database
        Private _currentLayout As String = "Model"
        Friend Property CurrentLayoutName As String
            Get
                Return _currentLayout
            End Get
            Set(value As String)
                _currentLayout = value
            End Set
        End Property

        ''' <summary>The material dictionary (ACAD_MATERIAL in the named objects dictionary), made on first use.</summary>
        Public ReadOnly Property MaterialDictionaryId As ObjectId
            Get
                Dim nod = CType(_nodId.Target, DBDictionary)
                If nod.Contains("ACAD_MATERIAL") Then Return nod.GetAt("ACAD_MATERIAL")
                Dim d As New DBDictionary
                Dim id = nod.SetAt("ACAD_MATERIAL", d)
                For Each n In {"ByBlock", "ByLayer", "Global"}
                    d.SetAt(n, New Material With {.Name = n})
                Next
                Return id
            End Get
        End Property

        ''' <summary>Extents of the model space entities; an empty drawing gives the inverted extents (1E20 / -1E20).</summary>
        Private Function ModelExtents() As Extents3d
            Dim ext As Extents3d, has As Boolean
            Dim ms = TryCast(ModelSpaceId.Target, BlockTableRecord)
            If ms IsNot Nothing Then
                For Each i In ms
                    Try
                        Dim e = CType(i.Target, Entity).GeometricExtents
                        If has Then ext.AddExtents(e) Else ext = e : has = True
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' entities without extents do not count
                    End Try
                Next
            End If
            If Not has Then Return New Extents3d(New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
            Return ext
        End Function
        ''' <summary>
        ''' Extmin and Extmax are recomputed from the model space entities on every read, whereas
        ''' AutoCAD returns the stored EXTMIN and EXTMAX header values, which change only when the
        ''' drawing's extents are updated.
        ''' </summary>
        Public ReadOnly Property Extmin As Point3d
            Get
                Return ModelExtents.MinPoint
            End Get
        End Property
        Public ReadOnly Property Extmax As Point3d
            Get
                Return ModelExtents.MaxPoint
            End Get
        End Property
    End Class

    Partial Public Class Layout
        ''' <summary>Takes the plot settings of another layout.</summary>
        Public Sub CopyFrom(other As Layout)
            WillChange()
            _plotConfig = other._plotConfig
        End Sub
    End Class

    ''' <summary>Layouts of the working database.</summary>
    Partial Public Class LayoutManager
        Private Shared ReadOnly _current As New LayoutManager
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return _current
            End Get
        End Property
        Private ReadOnly Property Db As Database
            Get
                If HostApplicationServices.WorkingDatabase Is Nothing Then Throw AcErr("NoDatabase")
                Return HostApplicationServices.WorkingDatabase
            End Get
        End Property
        Private Function Dict() As DBDictionary
            Return CType(Db.LayoutDictionaryId.Target, DBDictionary)
        End Function
        Public Function LayoutExists(name As String) As Boolean
            Return Dict().Contains(name)
        End Function
        Public Property CurrentLayout As String
            Get
                Return Db.CurrentLayoutName
            End Get
            Set(value As String)
                ' Setting only records the layout name in the database; AutoCAD also makes that
                ' layout the active tab in the editor.
                If Not LayoutExists(value) Then Throw AcErr("KeyNotFound")
                Db.CurrentLayoutName = CType(Dict().GetAt(value).Target, Layout).LayoutName
            End Set
        End Property
        ''' <summary>A new layout with its own paper space block, behind the last tab.</summary>
        Public Function CreateLayout(newName As String) As ObjectId
            Dim d = Dict()
            If d.Contains(newName) Then Throw AcErr("DuplicateRecordName")
            Dim bt = CType(Db.BlockTableId.Target, BlockTable)
            Dim n = 0
            While bt.Has("*Paper_Space" & n) : n += 1 : End While
            Dim btr As New BlockTableRecord With {.Name = "*Paper_Space" & n}
            Dim btrId = bt.AddRecord(btr)
            Dim tab = 0
            For Each e As DBDictionaryEntry In d
                tab = Math.Max(tab, CType(e.Value.Target, Layout).TabOrder + 1)
            Next
            Dim lay As New Layout With {.LayoutName = newName, .TabOrder = tab}
            lay.SetBlockTableRecord(btrId)
            Dim id = d.SetAt(newName, lay)
            btr.SetLayout(id)
            Return id
        End Function
        Public Sub DeleteLayout(delName As String)
            Dim d = Dict()
            If Not d.Contains(delName) Then Throw AcErr("KeyNotFound")
            Dim lay = CType(d.GetAt(delName).Target, Layout)
            If lay.ModelType Then Throw AcErr("NotApplicable")
            Dim btr = CType(lay.BlockTableRecordId.Target, BlockTableRecord)
            If String.Equals(Db.CurrentLayoutName, lay.LayoutName, StringComparison.OrdinalIgnoreCase) Then Db.CurrentLayoutName = "Model"
            d.Remove(delName)
            lay.Erase()
            btr?.Erase()
        End Sub
        ''' <summary>A new layout with the plot settings and a copy of the paper space contents of an existing one.</summary>
        Public Sub CopyLayout(copyName As String, newName As String)
            Dim d = Dict()
            If Not d.Contains(copyName) Then Throw AcErr("KeyNotFound")
            Dim src = CType(d.GetAt(copyName).Target, Layout)
            Dim id = CreateLayout(newName)
            Dim lay = CType(id.Target, Layout)
            lay.CopyFrom(src)
            Dim ids As New ObjectIdCollection
            For Each i In CType(src.BlockTableRecordId.Target, BlockTableRecord) : ids.Add(i) : Next
            If ids.Count > 0 Then Db.WblockCloneObjects(ids, lay.BlockTableRecordId, New IdMapping, DuplicateRecordCloning.Ignore, False)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Enum TransparencyMethod
        ByLayer = 0
        ByBlock = 1
        ByAlpha = 2
        ErrorValue = 3
    End Enum

    ''' <summary>Transparency: by layer/block or an alpha value (255 = opaque).</summary>
    Partial Public Structure Transparency
        Private _method As TransparencyMethod
        Private _alpha As Byte
        Public Sub New(alpha As Byte)
            _method = TransparencyMethod.ByAlpha : _alpha = alpha
        End Sub
        Public Sub New(method As TransparencyMethod)
            _method = method : _alpha = 255
        End Sub
        Public ReadOnly Property Alpha As Byte
            Get
                Return _alpha
            End Get
        End Property
        Public ReadOnly Property TransparencyMethod As TransparencyMethod
            Get
                Return _method
            End Get
        End Property
        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return _method = TransparencyMethod.ByLayer
            End Get
        End Property
    End Structure

    Partial Public Structure EntityColor
        Private _r, _g, _b As Byte
        Public Sub New(red As Byte, green As Byte, blue As Byte)
            _r = red : _g = green : _b = blue
        End Sub
        Public ReadOnly Property Red As Byte
            Get
                Return _r
            End Get
        End Property
        Public ReadOnly Property Green As Byte
            Get
                Return _g
            End Get
        End Property
        Public ReadOnly Property Blue As Byte
            Get
                Return _b
            End Get
        End Property
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface
    Public Enum Method
        UseDefault = 0
        Override = 1
    End Enum
End Namespace
