' Stand-in for the CAD host (AutoCAD .NET API): transactions over the in-memory database. Not the real product.
Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class TransactionManager
        Private ReadOnly _db As Database
        Private ReadOnly _stack As New List(Of Transaction)
        Friend Sub New(db As Database)
            _db = db
        End Sub
        Friend ReadOnly Property Database As Database
            Get
                Return _db
            End Get
        End Property
        Public Function StartTransaction() As Transaction
            Dim t = New Transaction(Me)
            _stack.Add(t)
            Return t
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(_stack.Count = 0, Nothing, _stack(_stack.Count - 1))
            End Get
        End Property
        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return _stack.Count
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            Dim t = TopTransaction
            If t Is Nothing Then Throw AcErr("NoActiveTransactions")
            Return t.GetObject(id, mode, openErased, forceOpenOnLockedLayer)
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Dim t = TopTransaction
            If t Is Nothing Then Throw AcErr("NoActiveTransactions")
            t.AddNewlyCreatedDBObject(obj, add)
        End Sub
        Friend Function Holds(o As DBObject) As Boolean
            Return _stack.Any(Function(t) t.Holds(o))
        End Function
        Friend Sub Ended(t As Transaction)
            _stack.Remove(t)
        End Sub
    End Class

    ''' <summary>Objects are live; opening for write keeps a snapshot that Abort restores. Commit fires ObjectModified.</summary>
    Partial Public Class Transaction
        Implements IDisposable
        Private ReadOnly _tm As TransactionManager
        Private ReadOnly _snap As New Dictionary(Of DBObject, String)
        Private ReadOnly _new As New List(Of DBObject)
        Private ReadOnly _opened As New HashSet(Of DBObject)
        Private ReadOnly _modified As New List(Of DBObject)
        Private _done As Boolean

        Friend Sub New(tm As TransactionManager)
            _tm = tm
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property
        ' Commit/Abort end the transaction; only Dispose disposes the object.
        Private _disposed As Boolean

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        ''' <summary>
        ''' The forceOpenOnLockedLayer argument is ignored and no layer lock is checked, so an
        ''' entity on a locked layer opens for write without error in this stub, unlike AutoCAD,
        ''' which throws eOnLockedLayer when such an entity is opened for write unless
        ''' forceOpenOnLockedLayer is true.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            If _done Then Throw AcErr("NoActiveTransactions")
            If id.IsNull Then Throw AcErr("NullObjectId")
            Dim o = id.Target
            If o Is Nothing Then Throw AcErr("UnknownHandle")
            If o.IsErased AndAlso Not openErased Then Throw AcErr("WasErased")
            If mode = OpenMode.ForWrite Then NoteWrite(o) Else o.SetOpenMode(mode)
            _opened.Add(o)
            Return o
        End Function

        Friend Sub NoteWrite(o As DBObject)
            o.SetOpenMode(OpenMode.ForWrite)
            If _new.Contains(o) OrElse _snap.ContainsKey(o) Then Return
            _snap(o) = Codec.ObjectLine(o)
        End Sub

        Friend Function Holds(o As DBObject) As Boolean
            Return _opened.Contains(o) OrElse _new.Contains(o) OrElse _snap.ContainsKey(o)
        End Function
        ''' <summary>The object is changed while in the database: snapshot for Abort, ObjectModified at Commit.</summary>
        Friend Sub NoteModified(o As DBObject)
            NoteWrite(o)
            If Not _modified.Contains(o) Then _modified.Add(o)
        End Sub
        Friend Sub NoteNew(o As DBObject)
            If Not _new.Contains(o) Then _new.Add(o)
        End Sub

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then
                NoteNew(obj)
                obj.SetOpenMode(OpenMode.ForWrite)
            ElseIf obj.Database IsNot Nothing Then
                obj.Database.Unregister(obj)
                _new.Remove(obj)
            End If
        End Sub

        Public Sub Commit()
            If _done Then Return
            _done = True
            _tm.Ended(Me)
            Dim outer = _tm.TopTransaction
            If outer IsNot Nothing Then
                ' nested: hand the records to the outer transaction, which closes the objects
                For Each o In _new : outer.NoteNew(o) : Next
                For Each o In _opened : outer._opened.Add(o) : Next
                For Each o In _modified
                    If Not outer._modified.Contains(o) Then outer._modified.Add(o)
                Next
                For Each kv In _snap
                    If Not outer._snap.ContainsKey(kv.Key) AndAlso Not outer._new.Contains(kv.Key) Then outer._snap(kv.Key) = kv.Value
                Next
                Return
            End If
            For Each o In _snap.Keys.Concat(_new).Concat(_opened).ToList
                o.SetOpenMode(OpenMode.ForRead)
            Next
            For Each o In _modified
                If o.Database IsNot Nothing AndAlso Not o.IsErased Then o.Database.FireModified(o)
            Next
        End Sub

        Public Sub Abort()
            If _done Then Return
            _done = True
            _tm.Ended(Me)
            For Each kv In _snap
                If kv.Key.Database Is Nothing Then Continue For
                Dim ctx As New Codec.Ctx With {.Db = kv.Key.Database}
                Dim wasErased = kv.Key.IsErased
                Codec.ReadInto(kv.Key, kv.Value, ctx)
                kv.Key.SetOpenMode(OpenMode.ForRead)
                If wasErased AndAlso Not kv.Key.IsErased Then kv.Key.Database.FireErased(kv.Key, False)
            Next
            For i = _new.Count - 1 To 0 Step -1
                Dim o = _new(i)
                If o.Database IsNot Nothing Then o.Database.Unregister(o)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _done Then Abort()
            _disposed = True
        End Sub
    End Class
End Namespace
