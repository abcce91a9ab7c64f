' Stand-in for the CAD host (AutoCAD .NET API): database objects, entities, XData and extents. Not the real product.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Structure Extents3d
        Private _min, _max As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            _min = min : _max = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property
        Public Sub [Set](min As Point3d, max As Point3d)
            _min = min : _max = max
        End Sub
        Public Sub AddPoint(p As Point3d)
            _min = New Point3d(Math.Min(_min.X, p.X), Math.Min(_min.Y, p.Y), Math.Min(_min.Z, p.Z))
            _max = New Point3d(Math.Max(_max.X, p.X), Math.Max(_max.Y, p.Y), Math.Max(_max.Z, p.Z))
        End Sub
        Public Sub AddExtents(e As Extents3d)
            AddPoint(e.MinPoint) : AddPoint(e.MaxPoint)
        End Sub
        Public Sub TransformBy(m As Matrix3d)
            Dim pts = {New Point3d(_min.X, _min.Y, _min.Z), New Point3d(_max.X, _min.Y, _min.Z), New Point3d(_min.X, _max.Y, _min.Z), New Point3d(_max.X, _max.Y, _min.Z),
                       New Point3d(_min.X, _min.Y, _max.Z), New Point3d(_max.X, _min.Y, _max.Z), New Point3d(_min.X, _max.Y, _max.Z), New Point3d(_max.X, _max.Y, _max.Z)}
            Dim f = pts(0).TransformBy(m)
            _min = f : _max = f
            For Each p In pts : AddPoint(p.TransformBy(m)) : Next
        End Sub
    End Structure

    Partial Public Structure TypedValue
        Private _code As Short
        Private _value As Object
        Public Sub New(typeCode As Integer, value As Object)
            _code = CShort(typeCode) : _value = value
        End Sub
        Public Sub New(typeCode As Integer)
            _code = CShort(typeCode)
        End Sub
        Public ReadOnly Property TypeCode As Short
            Get
                Return _code
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & _code & "," & If(_value Is Nothing, "", _value.ToString) & ")"
        End Function
    End Structure

    Partial Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue), IDisposable
        Private _items As New List(Of TypedValue)
        Public Sub New()
        End Sub
        Public Sub New(ParamArray values As TypedValue())
            _items.AddRange(values)
        End Sub
        Public Sub Add(v As TypedValue)
            _items.Add(v)
        End Sub
        Public Function AsArray() As TypedValue()
            Return _items.ToArray
        End Function
        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return _items.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            _items = New List(Of TypedValue)
        End Sub
    End Class

    Public Enum DxfCode As Short
        Start = 0
        Text = 1
        XRefPath = 1
        ShapeName = 2
        BlockName = 2
        AttributeTag = 2
        LayerName = 8
        Handle = 5
        Real = 40
        Int16 = 70
        Int32 = 90
        Color = 62
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataControlString = 1002
        ExtendedDataLayerName = 1003
        ExtendedDataBinaryChunk = 1004
        ExtendedDataHandle = 1005
        ExtendedDataXCoordinate = 1010
        ExtendedDataWorldXCoordinate = 1011
        ExtendedDataWorldXDisp = 1012
        ExtendedDataWorldXDir = 1013
        ExtendedDataReal = 1040
        ExtendedDataDist = 1041
        ExtendedDataScale = 1042
        ExtendedDataInteger16 = 1070
        ExtendedDataInteger32 = 1071
    End Enum

    Partial Public MustInherit Class DBObject
        Implements IDisposable
        <Transient> Private _db As Database
        <Transient> Private _mode As OpenMode = OpenMode.ForWrite
        <Transient> Private _disposed As Boolean
        Private _handle As Long
        Private _ownerId As ObjectId
        Private _erased As Boolean
        Private _xdata As New List(Of TypedValue)
        Private _extDict As ObjectId

        Friend Sub AttachTo(db As Database, h As Long, owner As ObjectId)
            _db = db : _handle = h : _ownerId = owner
        End Sub
        Friend Sub Detach()
            _db = Nothing
        End Sub
        Friend Sub SetOpenMode(m As OpenMode)
            _mode = m
        End Sub
        Friend Sub SetOwner(owner As ObjectId)
            _ownerId = owner
        End Sub
        Friend ReadOnly Property HandleValue As Long
            Get
                Return _handle
            End Get
        End Property
        Friend ReadOnly Property IsInternalValue As Boolean
            Get
                Return _db Is Nothing
            End Get
        End Property
        ''' <summary>Notes the object as changed in the running transaction (snapshot for Abort).</summary>
        Friend Sub WillChange()
            If _db IsNot Nothing Then _db.TransactionManager.TopTransaction?.NoteModified(Me)
        End Sub

        ''' <summary>Adds obj to this object's database as owned by this object, lists its id in ids, then fires ObjectAppended.</summary>
        Friend Function AppendOwned(obj As DBObject, ids As List(Of ObjectId)) As ObjectId
            If _db Is Nothing Then Throw AcErr("NotInDatabase")
            WillChange()
            Dim id = _db.AddObject(obj, ObjectId, False)
            ids.Add(id)
            _db.FireAppended(obj)
            Return id
        End Function

        Public ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(_db Is Nothing, ObjectId.Null, New ObjectId(_db, _handle))
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(_handle)
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return _ownerId
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return _erased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return _mode = OpenMode.ForWrite
            End Get
        End Property
        ''' <summary>True while a running transaction holds the object (opened or newly added in it).</summary>
        Public ReadOnly Property IsTransactionResident As Boolean
            Get
                Return _db IsNot Nothing AndAlso _db.TransactionManager.Holds(Me)
            End Get
        End Property
        ''' <summary>Proxy objects stand for classes of unknown applications; this database knows all of its classes.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return Autodesk.AutoCAD.Runtime.RXClass.GetClass(Me.GetType).DxfName.StartsWith("ACAD_PROXY")
            End Get
        End Property
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return _extDict
            End Get
        End Property

        ''' <summary>
        ''' An object that is already write-enabled passes without error in this stub and one opened
        ''' for read simply becomes writable, unlike AutoCAD, which throws eWasOpenForWrite when
        ''' UpgradeOpen is called on an object already open for write.
        ''' </summary>
        Public Sub UpgradeOpen()
            If _db IsNot Nothing AndAlso _db.TransactionManager.TopTransaction IsNot Nothing Then
                _db.TransactionManager.TopTransaction.NoteWrite(Me)
            Else
                _mode = OpenMode.ForWrite
            End If
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub
        ''' <summary>
        ''' This stub erases or unerases the object whatever its open mode, unlike AutoCAD, which
        ''' throws eNotOpenForWrite for an object opened only for read.
        ''' </summary>
        Public Overridable Sub [Erase](erasing As Boolean)
            If _db Is Nothing Then Throw AcErr("NotInDatabase")
            If _erased = erasing Then Return
            WillChange()
            _erased = erasing
            _db.FireErased(Me, erasing)
        End Sub

        ''' <summary>Extended data of all applications; setting replaces the groups of the applications it names
        ''' (a group with only the application name removes that application's data).</summary>
        Public Property XData As ResultBuffer
            Get
                If _xdata.Count = 0 Then Return Nothing
                Return New ResultBuffer(_xdata.ToArray)
            End Get
            Set(value As ResultBuffer)
                ' The setter checks neither the open mode nor whether each application name is in
                ' the RegAppTable, unlike AutoCAD, which throws eNotOpenForWrite for a read-open
                ' object and eRegAppIdNotFound for an unregistered application.
                WillChange()
                If value Is Nothing Then Return
                Dim groups = SplitXData(value.AsArray)
                Dim cur = SplitXData(_xdata.ToArray)
                For Each g In groups
                    Dim app = CStr(g(0).Value)
                    Dim idx = cur.FindIndex(Function(c) String.Equals(CStr(c(0).Value), app, StringComparison.OrdinalIgnoreCase))
                    If g.Count = 1 Then
                        If idx >= 0 Then cur.RemoveAt(idx)
                    ElseIf idx >= 0 Then
                        cur(idx) = g
                    Else
                        cur.Add(g)
                    End If
                Next
                _xdata = cur.SelectMany(Function(c) c).ToList
            End Set
        End Property

        Private Shared Function SplitXData(values As TypedValue()) As List(Of List(Of TypedValue))
            Dim res As New List(Of List(Of TypedValue))
            For Each v In values
                If v.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    res.Add(New List(Of TypedValue) From {v})
                ElseIf res.Count > 0 Then
                    res(res.Count - 1).Add(v)
                End If
            Next
            Return res
        End Function

        Public Function GetXDataForApplication(applicationName As String) As ResultBuffer
            Dim g = SplitXData(_xdata.ToArray).FirstOrDefault(Function(c) String.Equals(CStr(c(0).Value), applicationName, StringComparison.OrdinalIgnoreCase))
            Return If(g Is Nothing, Nothing, New ResultBuffer(g.ToArray))
        End Function

        ''' <summary>
        ''' No open-mode check is made in this stub, unlike AutoCAD, which throws eNotOpenForWrite
        ''' when the object is open only for read.
        ''' </summary>
        Public Sub CreateExtensionDictionary()
            If Not _extDict.IsNull Then Return
            If _db Is Nothing Then Throw AcErr("NotInDatabase")
            WillChange()
            _extDict = _db.AddObject(New DBDictionary, ObjectId)
        End Sub

        ''' <summary>A copy that is not in a database (same type, same properties and XData).</summary>
        Public Overridable Function Clone() As Object
            Dim ctx As New Codec.Ctx With {.Db = _db}
            Dim c = CType(Codec.NewFromLine(Codec.ObjectLine(Me), ctx), DBObject)
            c._handle = 0 : c._ownerId = ObjectId.Null : c._erased = False : c._extDict = ObjectId.Null : c._mode = OpenMode.ForWrite
            ' objects owned by the original (attributes, mesh vertices ...) stay with the original
            If _db IsNot Nothing Then
                Dim me1 = ObjectId
                For Each f In Codec.Fields(c.GetType)
                    Dim l = TryCast(f.GetValue(c), List(Of ObjectId))
                    If l IsNot Nothing Then l.RemoveAll(Function(i) i.Target IsNot Nothing AndAlso i.Target.OwnerId = me1)
                Next
            End If
            Return c
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class
End Namespace
