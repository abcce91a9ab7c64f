' Stand-in for the CAD host (AutoCAD .NET API): object ids, handles, id/object collections, class info. Not the real product.
Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Partial Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a.Value = b.Value
        End Operator
        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a.Value <> b.Value
        End Operator
    End Structure

    ''' <summary>Identifies an object of a database: (database, handle).</summary>
    Partial Public Structure ObjectId
        Implements IComparable(Of ObjectId)
        <Transient> Private ReadOnly _db As Database
        Private ReadOnly _h As Long
        Friend Sub New(db As Database, h As Long)
            _db = db : _h = h
        End Sub
        Public Shared ReadOnly Property Null As ObjectId = New ObjectId(Nothing, 0)
        Friend ReadOnly Property HandleValue As Long
            Get
                Return _h
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(_h)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return _db Is Nothing OrElse _h = 0
            End Get
        End Property
        Friend ReadOnly Property Target As DBObject
            Get
                If IsNull Then Return Nothing
                Return _db.Lookup(_h)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Dim o = Target
                Return o IsNot Nothing AndAlso o.IsErased
            End Get
        End Property
        Public ReadOnly Property ObjectClass As Autodesk.AutoCAD.Runtime.RXClass
            Get
                Dim o = Target
                If o Is Nothing Then Return Nothing
                Return Autodesk.AutoCAD.Runtime.RXClass.GetClass(o.GetType)
            End Get
        End Property
        Public Function GetObject(mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            If IsNull Then Throw AcErr("NullObjectId")
            Dim tr = _db.TransactionManager.TopTransaction
            If tr Is Nothing Then Throw AcErr("NoActiveTransactions")
            Return tr.GetObject(Me, mode, openErased, forceOpenOnLockedLayer)
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            If a.IsNull AndAlso b.IsNull Then Return True
            Return a._db Is b._db AndAlso a._h = b._h
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso CType(obj, ObjectId) = Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _h.GetHashCode
        End Function
        Public Function CompareTo(other As ObjectId) As Integer Implements IComparable(Of ObjectId).CompareTo
            Return _h.CompareTo(other._h)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & _h.ToString & ")"
        End Function
    End Structure

    Partial Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
        Implements IDisposable
        ''' <summary>Releases the ids (the collection is empty afterwards).</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            For Each i In ids : Add(i) : Next
        End Sub
        Public Function ToArray() As ObjectId()
            Return Items.ToArray
        End Function
    End Class

    Partial Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each o In Me
                ' Disposing the collection here also disposes each member that belongs to no
                ' database. In AutoCAD, disposing a DBObjectCollection leaves the objects it holds
                ' undisposed, so on the real host the caller must dispose them itself.
                If o IsNot Nothing AndAlso o.Database Is Nothing Then o.Dispose()
            Next
        End Sub
    End Class

    Partial Public Class IdPair
        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        Public ReadOnly Property IsCloned As Boolean
        Public Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean)
            Me.Key = key : Me.Value = value : Me.IsCloned = isCloned
        End Sub
    End Class

    ''' <summary>Source id -> clone id, filled by WblockCloneObjects/Insert.</summary>
    Partial Public Class IdMapping
        Implements IEnumerable(Of IdPair), IDisposable
        Private ReadOnly _pairs As New Dictionary(Of ObjectId, IdPair)
        Public Sub New()
        End Sub
        Default Public ReadOnly Property Item(key As ObjectId) As IdPair
            Get
                Return _pairs(key)
            End Get
        End Property
        Public Function Contains(key As ObjectId) As Boolean
            Return _pairs.ContainsKey(key)
        End Function
        Public Sub Add(pair As IdPair)
            _pairs(pair.Key) = pair
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of IdPair) Implements IEnumerable(Of IdPair).GetEnumerator
            Return _pairs.Values.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            _pairs.Clear()
        End Sub
    End Class

    Public Enum DuplicateRecordCloning
        NotApplicable = 0
        Ignore = 1
        Replace = 2
        Xref = 3
        MangleName = 4
        UnmangleName = 5
    End Enum

    Partial Public Class ObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property DBObject As DBObject
        Public Sub New(obj As DBObject)
            DBObject = obj
        End Sub
    End Class

    Partial Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs
        Public ReadOnly Property Erased As Boolean
        Public Sub New(obj As DBObject, erased As Boolean)
            MyBase.New(obj)
            Me.Erased = erased
        End Sub
    End Class

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)
    Public Delegate Sub ObjectErasedEventHandler(sender As Object, e As ObjectErasedEventArgs)
End Namespace

Namespace Autodesk.AutoCAD.Runtime
    ''' <summary>Runtime class description of a database object type (class name and DXF name).</summary>
    Partial Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Private Sub New(name As String, dxf As String)
            Me.Name = name : Me.DxfName = dxf
        End Sub
        Private Shared ReadOnly Known As New Dictionary(Of Type, RXClass)
        Public Shared Function GetClass(t As Type) As RXClass
            SyncLock Known
                Dim c As RXClass = Nothing
                If Known.TryGetValue(t, c) Then Return c
                Dim n = t.Name, dxf = n.ToUpperInvariant
                Dim map As New Dictionary(Of String, String) From {
                    {"Polyline", "LWPOLYLINE"}, {"Polyline2d", "POLYLINE"}, {"Polyline3d", "POLYLINE"}, {"PolyFaceMesh", "POLYLINE"},
                    {"DBText", "TEXT"}, {"MText", "MTEXT"}, {"DBPoint", "POINT"}, {"BlockReference", "INSERT"},
                    {"AttributeReference", "ATTRIB"}, {"AttributeDefinition", "ATTDEF"}, {"RasterImage", "IMAGE"},
                    {"DBDictionary", "DICTIONARY"}, {"Xrecord", "XRECORD"}, {"BlockTableRecord", "BLOCK_RECORD"},
                    {"LayerTableRecord", "LAYER"}, {"RegAppTableRecord", "APPID"}, {"LinetypeTableRecord", "LTYPE"},
                    {"TextStyleTableRecord", "STYLE"}, {"DrawOrderTable", "SORTENTSTABLE"}, {"MPolygon", "MPOLYGON"},
                    {"PolyFaceMeshVertex", "VERTEX"}, {"PolylineVertex3d", "VERTEX"}, {"Vertex2d", "VERTEX"}, {"FaceRecord", "VERTEX"}}
                ' A type missing from this map gets its upper-cased type name as its DXF name. For
                ' example, RotatedDimension gives ROTATEDDIMENSION here, while AutoCAD reports
                ' DIMENSION.
                If map.ContainsKey(n) Then dxf = map(n)
                ' The class name is built from the managed type name, so types not covered by the
                ' overrides below differ from AutoCAD wherever the native class is named
                ' otherwise. For example, Vertex2d gives AcDbVertex2d and DrawOrderTable gives
                ' AcDbDrawOrderTable, where AutoCAD reports AcDb2dVertex and AcDbSortentsTable.
                c = New RXClass("AcDb" & n.Replace("DB", ""), dxf)
                If n = "DBText" Then c = New RXClass("AcDbText", dxf)
                If n = "AttributeReference" Then c = New RXClass("AcDbAttribute", dxf)
                If n = "Polyline2d" Then c = New RXClass("AcDb2dPolyline", dxf)
                If n = "Polyline3d" Then c = New RXClass("AcDb3dPolyline", dxf)
                If n = "DBPoint" Then c = New RXClass("AcDbPoint", dxf)
                If n = "DBDictionary" Then c = New RXClass("AcDbDictionary", dxf)
                Known(t) = c
                Return c
            End SyncLock
        End Function
    End Class
End Namespace
