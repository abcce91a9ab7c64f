' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: quick info on the command line for selected objects (TORTERIOAcCycleQuickInfo). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' While alive, every object added to the document's selection gets its info (from the caller's function) written to the
    ''' command line. Ends with myFinalize or when the document is closed.
    ''' </summary>
    Public Class TORTERIOAcCycleQuickInfo

        Public Delegate Function getInfoFromObj(ByRef ObjID As ObjectId) As String

        Private Shared ReadOnly pLiving As New List(Of TORTERIOAcCycleQuickInfo)

        Private pDoc As Document
        Private pEditor As Editor
        Private ReadOnly pGetInfo As getInfoFromObj
        Private pLastID As ObjectId = ObjectId.Null

        Public Sub New(ByVal AcadDoc As Document, ByVal GetInfo As getInfoFromObj)
            If AcadDoc Is Nothing Then Throw New ArgumentNullException(NameOf(AcadDoc))
            If GetInfo Is Nothing Then Throw New ArgumentNullException(NameOf(GetInfo))
            pDoc = AcadDoc
            pEditor = AcadDoc.Editor
            pGetInfo = GetInfo
            AddHandler pEditor.SelectionAdded, AddressOf onSelectionAdded
            AddHandler AcApp.DocumentManager.DocumentToBeDestroyed, AddressOf onDocumentToBeDestroyed
            pLiving.Add(Me)
            pEditor.WriteMessage(vbLf & "Quick-Info aktiv: gewählte Objekte werden beschrieben." & vbLf)
        End Sub

        Public ReadOnly Property isAlive As Boolean
            Get
                Return pDoc IsNot Nothing
            End Get
        End Property

        Private Sub onSelectionAdded(ByVal sender As Object, ByVal e As SelectionAddedEventArgs)
            If pDoc Is Nothing OrElse e.AddedObjects Is Nothing Then Return
            For Each id As ObjectId In e.AddedObjects.GetObjectIds
                If id = pLastID OrElse id.IsNull OrElse id.IsErased Then Continue For
                pLastID = id
                Dim info As String
                Try
                    info = pGetInfo(id)
                Catch ex As System.Exception
                    info = "Keine Info: " & ex.Message
                End Try
                pEditor.WriteMessage(vbLf & "--- " & id.ObjectClass.DxfName & " [" & id.Handle.ToString & "] ---" & vbLf & info & vbLf)
            Next
        End Sub

        Private Sub onDocumentToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
            If e.Document Is pDoc Then myFinalize()
        End Sub

        Public Sub myFinalize()
            If pDoc Is Nothing Then Return
            RemoveHandler pEditor.SelectionAdded, AddressOf onSelectionAdded
            RemoveHandler AcApp.DocumentManager.DocumentToBeDestroyed, AddressOf onDocumentToBeDestroyed
            pLiving.Remove(Me)
            pDoc = Nothing
            pEditor = Nothing
        End Sub

        Friend Shared Sub finalizeAll()
            For Each q As TORTERIOAcCycleQuickInfo In pLiving.ToArray
                q.myFinalize()
            Next
        End Sub

    End Class

End Namespace
