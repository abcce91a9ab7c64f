' Stand-in for the CAD host (AutoCAD .NET API): symbol tables, records, dictionaries, xrecords, draw order, layouts. Not the real product.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Private _records As New List(Of ObjectId)

        Private Function Live() As IEnumerable(Of ObjectId)
            Return _records.Where(Function(i) i.IsValid)
        End Function
        Private Function Find(name As String, includeErased As Boolean) As ObjectId
            For Each i In Live()
                Dim r = CType(i.Target, SymbolTableRecord)
                If (includeErased OrElse Not r.IsErased) AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return ObjectId.Null
        End Function
        Public Function Has(name As String) As Boolean
            Return Not Find(name, False).IsNull
        End Function
        Public Function Has(id As ObjectId) As Boolean
            Return _records.Contains(id) AndAlso id.IsValid AndAlso Not id.IsErased
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim i = Find(name, False)
                If i.IsNull Then Throw AcErr("KeyNotFound")
                Return i
            End Get
        End Property
        Public Function Add(value As SymbolTableRecord) As ObjectId
            If Database Is Nothing Then Throw AcErr("NotInDatabase")
            If String.IsNullOrEmpty(value.Name) Then Throw AcErr("InvalidInput")
            If Has(value.Name) Then Throw AcErr("DuplicateRecordName")
            Return AddRecord(value)
        End Function
        Friend Function AddRecord(value As SymbolTableRecord) As ObjectId
            Return AppendOwned(value, _records)
        End Function
        ''' <summary>
        ''' Enumeration here drops only invalid ids and still yields erased records, unlike AutoCAD,
        ''' whose symbol tables skip erased records unless enumerated through IncludingErased.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live().ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Private _name As String = ""
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                ' The name is stored without any check, whereas AutoCAD rejects names containing
                ' characters not allowed in symbol names.
                WillChange()
                _name = value
            End Set
        End Property
    End Class

    Partial Public Class BlockTable
        Inherits SymbolTable
    End Class
    Partial Public Class LayerTable
        Inherits SymbolTable
    End Class
    Partial Public Class RegAppTable
        Inherits SymbolTable
    End Class
    Partial Public Class LinetypeTable
        Inherits SymbolTable
    End Class
    Partial Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Partial Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Partial Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Private _descr As String = ""
        Public Property AsciiDescription As String
            Get
                Return _descr
            End Get
            Set(value As String)
                WillChange()
                _descr = value
            End Set
        End Property
    End Class

    Partial Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Private _file As String = "txt"
        Private _size As Double
        Public Property FileName As String
            Get
                Return _file
            End Get
            Set(value As String)
                WillChange()
                _file = value
            End Set
        End Property
        Public Property TextSize As Double
            Get
                Return _size
            End Get
            Set(value As Double)
                WillChange()
                _size = value
            End Set
        End Property
    End Class

    Partial Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Private _color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Private _frozen, _off As Boolean
        Private _plottable As Boolean = True
        Private _lw As LineWeight = LineWeight.ByLineWeightDefault
        Private _ltName As String = "Continuous"
        Private _descr As String = ""
        Public Property Color As Color
            Get
                Return _color
            End Get
            Set(value As Color)
                WillChange()
                _color = value
            End Set
        End Property
        Public Property IsFrozen As Boolean
            Get
                Return _frozen
            End Get
            Set(value As Boolean)
                WillChange()
                _frozen = value
            End Set
        End Property
        Public Property IsOff As Boolean
            Get
                Return _off
            End Get
            Set(value As Boolean)
                WillChange()
                _off = value
            End Set
        End Property
        Public Property IsPlottable As Boolean
            Get
                Return _plottable
            End Get
            Set(value As Boolean)
                WillChange()
                _plottable = value
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return _lw
            End Get
            Set(value As LineWeight)
                WillChange()
                _lw = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return _descr
            End Get
            Set(value As String)
                WillChange()
                _descr = value
            End Set
        End Property
        Public Property LinetypeObjectId As ObjectId
            Get
                Dim lt = TryCast(Database?.LinetypeTableId.Target, LinetypeTable)
                Return If(lt IsNot Nothing AndAlso lt.Has(_ltName), lt(_ltName), ObjectId.Null)
            End Get
            Set(value As ObjectId)
                WillChange()
                ' Only the linetype's name is kept, and the getter looks it up again on each read.
                ' Renaming or erasing that linetype later therefore makes the getter return
                ' ObjectId.Null, whereas AutoCAD keeps the id itself.
                _ltName = CType(value.Target, LinetypeTableRecord).Name
            End Set
        End Property
    End Class

    Partial Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Private _ents As New List(Of ObjectId)
        Private _origin As Point3d
        Private _layoutId As ObjectId
        Private _drawOrderId As ObjectId
        Private _xrefPath As String = ""

        Friend Sub SetLayout(id As ObjectId)
            _layoutId = id
        End Sub
        Friend ReadOnly Property EntityIds As List(Of ObjectId)
            Get
                Return _ents
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            Return AppendOwned(entity, _ents)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return _ents.Where(Function(i) i.IsValid AndAlso Not i.IsErased).ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Property Origin As Point3d
            Get
                Return _origin
            End Get
            Set(value As Point3d)
                WillChange()
                _origin = value
            End Set
        End Property
        Public Property PathName As String
            Get
                Return _xrefPath
            End Get
            Set(value As String)
                WillChange()
                _xrefPath = value
            End Set
        End Property
        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return _layoutId
            End Get
        End Property
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not _layoutId.IsNull
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*")
            End Get
        End Property
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return _xrefPath <> ""
            End Get
        End Property
        ''' <summary>Parameters of a dynamic block (name, default value, allowed values), read from the drawing file.</summary>
        Private _dynDefs As New List(Of DynamicBlockReferenceProperty)
        Friend ReadOnly Property DynamicDefinitions As List(Of DynamicBlockReferenceProperty)
            Get
                Return _dynDefs
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return _dynDefs.Count > 0
            End Get
        End Property
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return _ents.Any(Function(i) i.IsValid AndAlso Not i.IsErased AndAlso TypeOf i.Target Is AttributeDefinition)
            End Get
        End Property
        ''' <summary>
        ''' directOnly and forceValidity are both ignored. Only references whose BlockTableRecord is
        ''' this record are collected, so passing false for directOnly does not add the indirect,
        ''' nested references that AutoCAD returns in that case.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim res As New ObjectIdCollection
            For Each o In Database.AllObjects
                Dim br = TryCast(o, BlockReference)
                If br IsNot Nothing AndAlso Not br.IsErased AndAlso br.BlockTableRecord = ObjectId Then res.Add(br.ObjectId)
            Next
            Return res
        End Function
        ''' <summary>The block's draw order table, made on first use.</summary>
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If _drawOrderId.IsNull OrElse Not _drawOrderId.IsValid Then
                    WillChange()
                    _drawOrderId = Database.AddObject(New DrawOrderTable, ObjectId)
                End If
                Return _drawOrderId
            End Get
        End Property

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each i In _ents.ToList
                If i.IsValid AndAlso i.IsErased <> erasing Then CType(i.Target, DBObject).Erase(erasing)
            Next
        End Sub
    End Class

    ''' <summary>Order of drawing of the entities of a block (first = bottom).</summary>
    Partial Public Class DrawOrderTable
        Inherits DBObject
        Private _order As New List(Of ObjectId)

        Private Function Full() As List(Of ObjectId)
            Dim btr = CType(OwnerId.Target, BlockTableRecord)
            Dim ents = btr.EntityIds.Where(Function(i) i.IsValid AndAlso Not i.IsErased).ToList
            Dim live As New HashSet(Of ObjectId)(ents)
            Dim res = _order.Where(Function(i) live.Contains(i)).Distinct.ToList
            Dim inOrder As New HashSet(Of ObjectId)(res)
            res.AddRange(ents.Where(Function(i) Not inOrder.Contains(i)))
            Return res
        End Function
        Public Function GetFullDrawOrder(honorSortentsMask As Byte) As ObjectIdCollection
            Return New ObjectIdCollection(Full().ToArray)
        End Function
        Public Sub MoveToTop(objectIds As ObjectIdCollection)
            WillChange()
            Dim f = Full()
            Dim moving As New HashSet(Of ObjectId)(objectIds)
            f.RemoveAll(Function(i) moving.Contains(i))
            f.AddRange(objectIds)
            _order = f
        End Sub
        Public Sub MoveToBottom(objectIds As ObjectIdCollection)
            WillChange()
            Dim f = Full()
            Dim moving As New HashSet(Of ObjectId)(objectIds)
            f.RemoveAll(Function(i) moving.Contains(i))
            f.InsertRange(0, objectIds)
            _order = f
        End Sub
    End Class

    Partial Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key : Me.Value = value
        End Sub
    End Structure

    Partial Public Class DBDictionaryEnumerator
        Implements IEnumerator(Of DBDictionaryEntry)
        Private ReadOnly _items As List(Of DBDictionaryEntry)
        Private _pos As Integer = -1
        Friend Sub New(items As List(Of DBDictionaryEntry))
            _items = items
        End Sub
        Public ReadOnly Property Current As DBDictionaryEntry Implements IEnumerator(Of DBDictionaryEntry).Current
            Get
                Return _items(_pos)
            End Get
        End Property
        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _pos += 1
            Return _pos < _items.Count
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            _pos = -1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            _pos = _items.Count
        End Sub
    End Class

    Partial Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Private _keys As New List(Of String)
        Private _ids As New List(Of ObjectId)

        Private Function IndexOf(key As String) As Integer
            For i = 0 To _keys.Count - 1
                If String.Equals(_keys(i), key, StringComparison.OrdinalIgnoreCase) AndAlso _ids(i).IsValid AndAlso Not _ids(i).IsErased Then Return i
            Next
            Return -1
        End Function
        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Public Function Contains(id As ObjectId) As Boolean
            Return _ids.Contains(id) AndAlso id.IsValid AndAlso Not id.IsErased
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property
        Public Function GetAt(key As String) As ObjectId
            Dim i = IndexOf(key)
            If i < 0 Then Throw AcErr("KeyNotFound")
            Return _ids(i)
        End Function
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Return GetAt(key)
            End Get
        End Property
        ''' <summary>Adds the object to the database (if new) under the key, replacing an entry of the same key.</summary>
        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            If Database Is Nothing Then Throw AcErr("NotInDatabase")
            WillChange()
            Dim isNew = newValue.Database Is Nothing
            Dim id = If(isNew, Database.AddObject(newValue, ObjectId, False), newValue.ObjectId)
            newValue.SetOwner(ObjectId)
            Dim i = IndexOf(searchKey)
            If i >= 0 Then
                Dim old = _ids(i)
                _ids(i) = id
                If old <> id AndAlso old.IsValid Then CType(old.Target, DBObject).Erase()
            Else
                _keys.Add(searchKey) : _ids.Add(id)
            End If
            If isNew Then Database.FireAppended(newValue)
            Return id
        End Function
        Public Function Remove(key As String) As ObjectId
            Dim i = IndexOf(key)
            If i < 0 Then Throw AcErr("KeyNotFound")
            WillChange()
            Dim id = _ids(i)
            _keys.RemoveAt(i) : _ids.RemoveAt(i)
            Return id
        End Function
        Public Sub Remove(id As ObjectId)
            Dim i = _ids.IndexOf(id)
            If i < 0 Then Throw AcErr("KeyNotFound")
            WillChange()
            _keys.RemoveAt(i) : _ids.RemoveAt(i)
        End Sub
        Private Function Entries() As List(Of DBDictionaryEntry)
            Dim res As New List(Of DBDictionaryEntry)
            For i = 0 To _keys.Count - 1
                If _ids(i).IsValid AndAlso Not _ids(i).IsErased Then res.Add(New DBDictionaryEntry(_keys(i), _ids(i)))
            Next
            Return res
        End Function
        Public Function GetEnumerator() As DBDictionaryEnumerator
            Return New DBDictionaryEnumerator(Entries())
        End Function
        Private Function GetEnumerator2() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class Xrecord
        Inherits DBObject
        Private _data As New List(Of TypedValue)
        Public Property Data As ResultBuffer
            Get
                Return New ResultBuffer(_data.ToArray)
            End Get
            Set(value As ResultBuffer)
                WillChange()
                _data = If(value Is Nothing, New List(Of TypedValue), value.AsArray.ToList)
            End Set
        End Property
    End Class

    Partial Public Class Layout
        Inherits DBObject
        Private _name As String = ""
        Private _tab As Integer
        Private _btrId As ObjectId
        Private _plotConfig As String = "None"
        ''' <summary>Name of the plot device (.pc3) of the layout.</summary>
        Public ReadOnly Property PlotConfigurationName As String
            Get
                Return _plotConfig
            End Get
        End Property
        Friend Sub SetPlotConfigurationName(name As String)
            WillChange()
            _plotConfig = name
        End Sub
        Friend Sub SetBlockTableRecord(id As ObjectId)
            _btrId = id
        End Sub
        Public Property LayoutName As String
            Get
                Return _name
            End Get
            Set(value As String)
                WillChange()
                _name = value
            End Set
        End Property
        Public Property TabOrder As Integer
            Get
                Return _tab
            End Get
            Set(value As Integer)
                WillChange()
                _tab = value
            End Set
        End Property
        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return _btrId
            End Get
        End Property
        Public ReadOnly Property ModelType As Boolean
            Get
                Dim b = TryCast(_btrId.Target, BlockTableRecord)
                Return b IsNot Nothing AndAlso String.Equals(b.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class
End Namespace
