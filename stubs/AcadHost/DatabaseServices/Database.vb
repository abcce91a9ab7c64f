' Stand-in for the CAD host (AutoCAD .NET API): the in-memory drawing database, its transactions and base objects. Not the real product.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DwgVersion
        AC1015 = 23
        AC1018 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Current = 33
        Newest = 33
    End Enum

    Partial Public Class Database
        Implements IDisposable
        <Transient> Private _objects As New Dictionary(Of Long, DBObject)
        <Transient> Private _tm As TransactionManager
        Private _nextHandle As Long = 1
        Private _blockTableId, _layerTableId, _regAppTableId, _linetypeTableId, _textStyleTableId, _nodId As ObjectId
        Private _clayer As ObjectId
        Private _insunits As Integer = 6
        <Transient> Private _filename As String = ""
        <Transient> Private _disposed As Boolean

        Public Event ObjectAppended As ObjectEventHandler
        Public Event ObjectModified As ObjectEventHandler
        Public Event ObjectErased As ObjectErasedEventHandler

        Public Sub New()
            Me.New(True, False)
        End Sub

        ''' <summary>
        ''' noDocument is ignored in this stub, unlike AutoCAD, where it decides whether the new
        ''' database is tied to the current document.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            _tm = New TransactionManager(Me)
            If buildDefaultDrawing Then BuildDefaults()
        End Sub

        ''' <summary>
        ''' This stub builds only the block, layer, registered application, linetype and text style
        ''' tables plus the named objects dictionary, while AutoCAD's default drawing also holds
        ''' dimension style, view, viewport and UCS tables among others.
        ''' </summary>
        Private Sub BuildDefaults()
            _blockTableId = AddObject(New BlockTable, ObjectId.Null)
            _layerTableId = AddObject(New LayerTable, ObjectId.Null)
            _regAppTableId = AddObject(New RegAppTable, ObjectId.Null)
            _linetypeTableId = AddObject(New LinetypeTable, ObjectId.Null)
            _textStyleTableId = AddObject(New TextStyleTable, ObjectId.Null)
            _nodId = AddObject(New DBDictionary, ObjectId.Null)
            Dim layer0 = New LayerTableRecord With {.Name = "0"}
            _clayer = Table(Of LayerTable)(_layerTableId).AddRecord(layer0)
            Table(Of RegAppTable)(_regAppTableId).AddRecord(New RegAppTableRecord With {.Name = "ACAD"})
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                Table(Of LinetypeTable)(_linetypeTableId).AddRecord(New LinetypeTableRecord With {.Name = n})
            Next
            Table(Of TextStyleTable)(_textStyleTableId).AddRecord(New TextStyleTableRecord With {.Name = "Standard"})
            Dim nod = CType(_nodId.Target, DBDictionary)
            Dim layouts = New DBDictionary
            nod.SetAt("ACAD_LAYOUT", layouts)
            nod.SetAt("ACAD_GROUP", New DBDictionary)
            Dim bt = Table(Of BlockTable)(_blockTableId)
            For Each spec In {({"*Model_Space", "Model"}), ({"*Paper_Space", "Layout1"})}
                Dim btr = New BlockTableRecord With {.Name = spec(0)}
                Dim btrId = bt.AddRecord(btr)
                Dim lay = New Layout With {.LayoutName = spec(1), .TabOrder = If(spec(1) = "Model", 0, 1)}
                lay.SetBlockTableRecord(btrId)
                If spec(1) <> "Model" Then lay.SetPlotConfigurationName("DWG To PDF.pc3")
                btr.SetLayout(layouts.SetAt(spec(1), lay))
            Next
        End Sub

        Private Function Table(Of T As DBObject)(id As ObjectId) As T
            Return CType(id.Target, T)
        End Function

        ' ---------------- object registry ----------------
        Friend Function Lookup(h As Long) As DBObject
            Dim o As DBObject = Nothing
            If _objects IsNot Nothing AndAlso _objects.TryGetValue(h, o) Then Return o
            Return Nothing
        End Function

        Friend ReadOnly Property AllObjects As IEnumerable(Of DBObject)
            Get
                Return _objects.Values.ToList
            End Get
        End Property

        ''' <summary>Adds a new object to the database: gives it a handle and an owner, fires ObjectAppended.</summary>
        Friend Function AddObject(obj As DBObject, owner As ObjectId, Optional fire As Boolean = True) As ObjectId
            If obj.Database IsNot Nothing Then Throw AcErr("AlreadyInDb")
            Dim h = _nextHandle
            _nextHandle += 1
            obj.AttachTo(Me, h, owner)
            _objects(h) = obj
            _tm.TopTransaction?.NoteNew(obj)
            If fire Then RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
            Return obj.ObjectId
        End Function

        ''' <summary>ObjectAppended for an object added with fire:=False, once its owner lists it.</summary>
        Friend Sub FireAppended(obj As DBObject)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
        End Sub

        ''' <summary>Adds an object read from a file or cloned with a known handle.</summary>
        Friend Sub Register(obj As DBObject, h As Long)
            obj.AttachTo(Me, h, obj.OwnerId)
            _objects(h) = obj
            If h >= _nextHandle Then _nextHandle = h + 1
        End Sub

        Friend Function NewHandle() As Long
            _nextHandle += 1
            Return _nextHandle - 1
        End Function

        Friend Sub Unregister(obj As DBObject)
            _objects.Remove(obj.HandleValue)
            obj.Detach()
        End Sub

        Friend Sub FireModified(obj As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(obj))
        End Sub
        Friend Sub FireErased(obj As DBObject, erased As Boolean)
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(obj, erased))
        End Sub

        ' ---------------- public members ----------------
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _blockTableId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return _layerTableId
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return _regAppTableId
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return _linetypeTableId
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return _textStyleTableId
            End Get
        End Property
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return _nodId
            End Get
        End Property
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Dim nod = CType(_nodId.Target, DBDictionary)
                Return If(nod IsNot Nothing AndAlso nod.Contains("ACAD_LAYOUT"), nod.GetAt("ACAD_LAYOUT"), ObjectId.Null)
            End Get
        End Property
        Public Property Clayer As ObjectId
            Get
                Return _clayer
            End Get
            Set(value As ObjectId)
                _clayer = value
            End Set
        End Property
        Public Property Insunits As Integer
            Get
                Return _insunits
            End Get
            Set(value As Integer)
                _insunits = value
            End Set
        End Property
        Public ReadOnly Property Filename As String
            Get
                Return _filename
            End Get
        End Property
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property
        ''' <summary>The block of the current layout (model space, or the paper space of the current layout tab).</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Dim ld = TryCast(LayoutDictionaryId.Target, DBDictionary)
                If ld IsNot Nothing AndAlso ld.Contains(_currentLayout) Then
                    Dim lay = TryCast(ld.GetAt(_currentLayout).Target, Layout)
                    If lay IsNot Nothing AndAlso lay.BlockTableRecordId.IsValid Then Return lay.BlockTableRecordId
                End If
                Return ModelSpaceId
            End Get
        End Property
        Friend ReadOnly Property ModelSpaceId As ObjectId
            Get
                Dim bt = TryCast(_blockTableId.Target, BlockTable)
                Return If(bt Is Nothing OrElse Not bt.Has(BlockTableRecord.ModelSpace), ObjectId.Null, bt(BlockTableRecord.ModelSpace))
            End Get
        End Property

        ''' <summary>Finds the id of the object with the given handle.</summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            If Lookup(objHandle.Value) Is Nothing Then
                Throw AcErr("UnknownHandle")
            End If
            Return New ObjectId(Me, objHandle.Value)
        End Function

        Public Function TryGetObjectId(objHandle As Handle, ByRef id As ObjectId) As Boolean
            If Lookup(objHandle.Value) Is Nothing Then id = ObjectId.Null : Return False
            id = New ObjectId(Me, objHandle.Value)
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub

        ' ---------------- files ----------------
        ''' <summary>The DATABASE line of the file format (the database's own fields).</summary>
        Friend Function HeaderLine() As String
            Dim l = Codec.ObjectLine(Me)
            Dim k = l.IndexOf(" "c)
            Return "DATABASE" & If(k < 0, "", l.Substring(k))
        End Function

        ''' <summary>
        ''' This stub writes a UTF-8 text listing of the objects instead of a binary DWG file and
        ''' ignores version, unlike AutoCAD, which writes a DWG in the format the version names.
        ''' </summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Dim lines As New List(Of String) From {"ACADHOSTDWG 1", HeaderLine()}
            For Each o In _objects.Values.OrderBy(Function(x) x.HandleValue)
                If o.IsErased Then Continue For
                lines.Add(Codec.ObjectLine(o))
            Next
            Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName))
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
            IO.File.WriteAllLines(fileName, lines, New Text.UTF8Encoding(False))
            _filename = fileName
        End Sub

        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As Object)
            SaveAs(fileName, version)
        End Sub

        ''' <summary>
        ''' fileSharing, allowCPConversion and password are ignored, and only this stub's own text
        ''' format can be read, unlike AutoCAD, which reads DWG files and honours the sharing mode
        ''' and password.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw AcErr("FileNotFound")
            Dim lines = IO.File.ReadAllLines(fileName)
            If lines.Length < 2 OrElse Not lines(0).StartsWith("ACADHOSTDWG") Then
                Throw AcErr("DwgNeedsRecovery")
            End If
            _objects.Clear()
            Dim ctx As New Codec.Ctx With {.Db = Me}
            Codec.ReadInto(Me, lines(1), ctx)
            Dim read As New List(Of DBObject)
            For i = 2 To lines.Length - 1
                If lines(i).Trim = "" Then Continue For
                Dim o = CType(Codec.NewFromLine(lines(i), ctx), DBObject)
                If o.HandleValue = 0 Then o.AttachTo(Me, 1000000 + i, o.OwnerId)
                Register(o, o.HandleValue)
                read.Add(o)
            Next
            If _blockTableId.IsNull Then BuildDefaults()
            ' records that no table lists are added to their table
            For Each r In read.OfType(Of SymbolTableRecord)()
                Dim table = TableFor(r)
                If Not table.Has(r.ObjectId) Then table.AddExisting(r.ObjectId) : r.SetOwner(table.ObjectId)
            Next
            ' entities that no block lists are added to their owner block (model space when they have none)
            For Each e In read.OfType(Of Entity)()
                Dim owner = TryCast(e.OwnerId.Target, BlockTableRecord)
                If owner Is Nothing AndAlso e.OwnerId.Target IsNot Nothing Then Continue For
                If owner Is Nothing Then owner = CType(ModelSpaceId.Target, BlockTableRecord) : e.SetOwner(owner.ObjectId)
                If Not owner.EntityIds.Contains(e.ObjectId) Then owner.EntityIds.Add(e.ObjectId)
            Next
            _filename = fileName
        End Sub

        ''' <summary>
        ''' Every FileOpenMode maps to FileShare.Read in this stub, unlike AutoCAD, which opens the
        ''' file with the sharing that the mode names.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ReadDwgFile(fileName, IO.FileShare.Read, allowCPConversion, password)
        End Sub
    End Class

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    Partial Public Class HostApplicationServices
        Private Shared _current As HostApplicationServices
        Private Shared _working As Database
        Public Shared Property Current As HostApplicationServices
            Get
                If _current Is Nothing Then _current = New HostApplicationServices
                Return _current
            End Get
            Set(value As HostApplicationServices)
                _current = value
            End Set
        End Property
        ''' <summary>
        ''' Stays Nothing in this stub until code sets it, whereas in a running AutoCAD session it
        ''' gives the database of the active document.
        ''' </summary>
        Public Shared Property WorkingDatabase As Database
            Get
                Return _working
            End Get
            Set(value As Database)
                _working = value
            End Set
        End Property
    End Class
End Namespace
