' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.ApplicationServices documents (Document, DocumentCollection, DocumentLock, events). Not the real product.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)
    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Public Class CommandEventArgs
        Inherits EventArgs
        Public ReadOnly Property GlobalCommandName As String
        Friend Sub New(globalCommandName As String)
            Me.GlobalCommandName = globalCommandName
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Friend Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    ''' <summary>A lock on a document; Dispose releases it.</summary>
    Public NotInheritable Class DocumentLock
        Implements IDisposable
        Private pDoc As Document
        ''' <summary>
        ''' This stub only counts locks on the document and blocks nothing, unlike AutoCAD, whose
        ''' lock keeps other access to the drawing out until it is disposed.
        ''' </summary>
        Friend Sub New(doc As Document)
            pDoc = doc
            doc.pLockCount += 1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If pDoc IsNot Nothing Then
                pDoc.pLockCount -= 1
                pDoc = Nothing
            End If
        End Sub
    End Class

    ''' <summary>An open drawing: its database, editor, window and command events.</summary>
    Partial Public NotInheritable Class Document
        Private ReadOnly pDb As Database
        Private ReadOnly pEditor As Editor
        Private ReadOnly pWindow As Autodesk.AutoCAD.Windows.Window
        Private pComDoc As Autodesk.AutoCAD.Interop.AcadDocument
        Friend pName As String
        Friend pLockCount As Integer
        Friend pCommandStack As New List(Of String)
        Friend ReadOnly pVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler
        Public Event CommandCancelled As CommandEventHandler
        Public Event CommandFailed As CommandEventHandler

        Friend Sub New(db As Database, name As String)
            pDb = db
            pName = name
            pEditor = New Editor(Me)
            pWindow = New Autodesk.AutoCAD.Windows.Window(Me)
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return pDb
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return pEditor
            End Get
        End Property

        ''' <summary>Full path of a saved drawing, or "DrawingN.dwg" for a new one.</summary>
        Public ReadOnly Property Name As String
            Get
                Return pName
            End Get
        End Property

        Public ReadOnly Property Window As Autodesk.AutoCAD.Windows.Window
            Get
                Return pWindow
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return Core.Application.DocumentManager IsNot Nothing AndAlso Core.Application.DocumentManager.MdiActiveDocument Is Me
            End Get
        End Property


        Public ReadOnly Property TransactionManager As Autodesk.AutoCAD.DatabaseServices.TransactionManager
            Get
                Return pDb.TransactionManager
            End Get
        End Property

        ''' <summary>Global names of the running commands, innermost last, joined by "'" ("" when quiescent).</summary>
        Public ReadOnly Property CommandInProgress As String
            Get
                Return String.Join("'", pCommandStack)
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function

        ''' <summary>The COM document object (Interop.AcadDocument).</summary>
        Public ReadOnly Property AcadDocument As Object
            Get
                If pComDoc Is Nothing Then pComDoc = New Autodesk.AutoCAD.Interop.AcadDocument(Me)
                Return pComDoc
            End Get
        End Property

        ''' <summary>Queues text for the command line; it runs when the current command ends ("\n" or " " ends an input).</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' The wrapUpInactiveDoc and echoCommand arguments are ignored in this stub, whereas in
            ' AutoCAD echoCommand decides whether the queued text is echoed on the command line.
            If activate Then Core.Application.DocumentManager.MdiActiveDocument = Me
            AcadHost.HostSession.Current.QueueCommandString(command)
        End Sub

        Public Sub CloseAndDiscard()
            Core.Application.DocumentManager.CloseDocument(Me)
        End Sub

        Public Sub CloseAndSave(fileName As String)
            pDb.SaveAs(fileName, DwgVersion.Current)
            pName = fileName
            Core.Application.DocumentManager.CloseDocument(Me)
        End Sub

        Private pDisposed As Boolean

        ''' <summary>Releases this wrapper; a closed document counts as disposed too.</summary>
        Public Sub Dispose()
            pDisposed = True
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pDisposed OrElse Core.Application.DocumentManager Is Nothing OrElse Not Core.Application.DocumentManager.Cast(Of Document).Contains(Me)
            End Get
        End Property

        Friend Sub OnCommandWillStart(name As String)
            pCommandStack.Add(name)
            RaiseEvent CommandWillStart(Me, New CommandEventArgs(name))
        End Sub

        ''' <summary>outcome: 0 ended, 1 cancelled, 2 failed.</summary>
        Friend Sub OnCommandFinished(name As String, outcome As Integer)
            If pCommandStack.Count > 0 Then pCommandStack.RemoveAt(pCommandStack.Count - 1)
            Dim e As New CommandEventArgs(name)
            Select Case outcome
                Case 0 : RaiseEvent CommandEnded(Me, e)
                Case 1 : RaiseEvent CommandCancelled(Me, e)
                Case Else : RaiseEvent CommandFailed(Me, e)
            End Select
        End Sub
    End Class

    ''' <summary>The open documents of the host.</summary>
    Partial Public NotInheritable Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly pDocs As New List(Of Document)
        Private pActive As Document
        Private pNewCounter As Integer

        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        Public Event DocumentActivated As DocumentCollectionEventHandler
        Public Event DocumentBecameCurrent As DocumentCollectionEventHandler

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pDocs.Count
            End Get
        End Property

        Public Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
            Set(value As Document)
                If value Is pActive OrElse (value IsNot Nothing AndAlso Not pDocs.Contains(value)) Then Return
                pActive = value
                If value IsNot Nothing Then
                    HostApplicationServices.WorkingDatabase = value.Database
                    RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(value))
                    RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(value))
                End If
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pDocs.ToArray().GetEnumerator()
        End Function

        Public Function GetDocument(db As Database) As Document
            Return pDocs.FirstOrDefault(Function(d) d.Database Is db)
        End Function

        ''' <summary>New drawing from a template ("" or Nothing: empty drawing); it becomes the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            Dim db As Database
            If Not String.IsNullOrEmpty(templateFileName) AndAlso IO.File.Exists(templateFileName) Then
                db = New Database(False, True)
                db.ReadDwgFile(templateFileName, IO.FileShare.Read, True, "")
            Else
                db = New Database(True, True)
            End If
            pNewCounter += 1
            Return AddDocument(db, "Drawing" & pNewCounter & ".dwg")
        End Function

        ''' <summary>Opens a drawing file as a new document; it becomes the active document.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Return Open(fileName, forReadOnly, "")
        End Function

        ''' <summary>
        ''' The forReadOnly argument is not used here, so the drawing is never marked read-only,
        ''' unlike AutoCAD, which opens it read-only when the argument is True.
        ''' </summary>
        Public Function Open(fileName As String, forReadOnly As Boolean, password As String) As Document
            Dim full As String = IO.Path.GetFullPath(fileName)
            If Not IO.File.Exists(full) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileNotFound, "eFileNotFound: " & fileName)
            Dim db As New Database(False, True)
            db.ReadDwgFile(full, IO.FileShare.Read, True, password)
            Return AddDocument(db, full)
        End Function

        Friend Function AddDocument(db As Database, name As String) As Document
            Dim doc As New Document(db, name)
            pDocs.Add(doc)
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(doc))
            MdiActiveDocument = doc
            Return doc
        End Function

        ''' <summary>Closes a document: DocumentToBeDestroyed, removal; the next document becomes current.</summary>
        Friend Sub CloseDocument(doc As Document)
            If Not pDocs.Contains(doc) Then Return
            RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(doc))
            pDocs.Remove(doc)
            If pActive Is doc Then
                pActive = Nothing
                If pDocs.Count > 0 Then MdiActiveDocument = pDocs(pDocs.Count - 1)
            End If
            doc.Database.Dispose()
        End Sub
    End Class

End Namespace
