' Links AutoCAD's document collection to one OOCKernelConnDoc per drawing, held in a shared
' Collection keyed by Doc.Key. The constructor only stores the document manager, which binds its
' events. InitializeValues must follow: it builds a connection for each open drawing, pushes the
' current one to the UI and initializes HMapDGM. After that, document events create connections
' for new drawings, finalize them on close and refresh the UI on activation. The collection and
' the last-pushed ID are Shared, so the shared lookups and commands see the same state as every
' instance. myFinalize tears everything down and unbinds the events.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.HMap
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Namespace OOCAcad
Public Class OOCKernelConnApp

    ''' <summary>
    ''' Nothing before InitializeValues and after FinalizeKernelConnDocColl. While it is Nothing,
    ''' every lookup returns Nothing.
    ''' </summary>
    Private Shared pKernelConnDocColl As Collection
    ''' <summary>
    ''' ID of the connection last pushed to the UI by UpdateDrawingProperties, or -1 when none was
    ''' found.
    ''' </summary>
    Private Shared pKernelConnDocPreviousID As Long
    Private Shared pHMapDgmEnabled As Boolean = False
    ''' <summary>
    ''' WithEvents, so the Handles clauses below follow whatever manager is assigned here.
    ''' </summary>
    Private WithEvents pAcadDocMan As Autodesk.AutoCAD.ApplicationServices.DocumentCollection

    Public Delegate Sub KernelDoc_AddedEventHandler(ByRef Doc As OOCKernelConnDoc)
    Public Event KernelDoc_Added As KernelDoc_AddedEventHandler

    Public Delegate Sub KernelDoc_RemovedEventHandler(ByVal DocID As Integer, ByVal DocKey As String, ByVal DocName As String, ByVal DocUIListID As Integer)
    Public Event KernelDoc_Removed As KernelDoc_RemovedEventHandler

    Public Sub New(ByRef AcadDocMan As Autodesk.AutoCAD.ApplicationServices.DocumentCollection)
        ' On Error Resume Next

        Dim lastID As Long

        ' Baseline ID for the MessagesErrOccured check after the manager is validated.
        lastID = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Errors)

        If AcadDocMan Is Nothing Then
            TORTERIOMessaging.MessageAdd2("ISHOOCKernel kann nicht initialisiert werden (AcadDocumentManager is nothing)", Err, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
            Call Me.myFinalize()
        Else
            Me.pAcadDocMan = AcadDocMan
        End If
        If TORTERIOMessaging.MessagesErrOccured(lastID) Then
            Call Me.myFinalize()
        End If

        ' On Error GoTo 0

    End Sub
    ''' <summary>
    ''' Shuts down HMapDGM and the shared editor helper first, then finalizes each drawing
    ''' connection, then drops the document manager.
    ''' </summary>
    Public Sub myFinalize()
        ' On Error Resume Next

        Call TORTERIO.HMap.HMapDGM.myFinalize()
        Call TORTERIOAcadConn.TORTERIOAcDocED.SharedExit()
        Call FinalizeKernelConnDocColl()
        ' Unbinds the drawing events, so a released connection builds no kernels for drawings opened later.
        pAcadDocMan = Nothing

        ' On Error GoTo 0
    End Sub

    ''' <summary>
    ''' With ReInit and a non-empty collection, it tears everything down and rebuilds. When the
    ''' collection already exists, a call with ReInit False does nothing, and so does ReInit True on
    ''' an empty collection, because the rebuild only happens while the collection is Nothing.
    ''' </summary>
    Public Sub InitializeValues(ByVal ReInit As Boolean)
        If ReInit AndAlso Not pKernelConnDocColl Is Nothing AndAlso pKernelConnDocColl.Count > 0 Then
            Call Me.FinalizeKernelConnDocColl()
        End If
        If pKernelConnDocColl Is Nothing Then
            pKernelConnDocColl = New Collection
            ' The collection must exist before it is filled, and UpdateDrawingProperties needs it
            ' filled to find the current drawing.
            Call Me.InitializeKernelConnDocCollFromAcadDocs()
            Call Me.UpdateDrawingProperties()
            ' A failing HMapDGM initialization only turns DgmEnabled off. It does not stop the
            ' kernel connection.
            Try
                pHMapDgmEnabled = TORTERIO.HMap.HMapDGM.Init(TORTERIOAcadConn.TORTERIOAcConn.AcadAppCOM)
            Catch ex As Exception
                pHMapDgmEnabled = False
            End Try
        End If
    End Sub
    Private Sub InitializeKernelConnDocCollFromAcadDocs()
        ' On Error Resume Next

        Dim lastID As Long
        Dim KernelConnDoc As OOCKernelConnDoc

        lastID = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Errors)

        If pAcadDocMan Is Nothing Then
            TORTERIOMessaging.MessageAdd2("KernelDoc-Connection could not be built (AcadDocumentManager is nothing)", Nothing, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
        Else
            For Each myAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document In pAcadDocMan
                ' Each connection receives this instance. The returned object is not stored here.
                KernelConnDoc = New OOCKernelConnDoc(Me, myAcadDoc, False)
                If TORTERIOMessaging.MessagesErrOccured(lastID) Then
                    TORTERIOMessaging.MessageAdd2("KernelDoc-Connection for '" & myAcadDoc.Name & "' could not be built, complete collection-building stopped", Nothing, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
                End If
            Next
        End If

        ' On Error GoTo 0
    End Sub
    Private Sub FinalizeKernelConnDocColl()
        ' On Error Resume Next

        Dim myColCount As Integer
        Dim KernelConnDoc As OOCKernelConnDoc

        If Not pKernelConnDocColl Is Nothing Then
            myColCount = pKernelConnDocColl.Count
            ' Walks from Count down to 1 because the VB Collection is one-based.
            For loopCT As Integer = myColCount To 1 Step -1
                KernelConnDoc = CType(pKernelConnDocColl(loopCT), OOCKernelConnDoc)
                If Not KernelConnDoc Is Nothing Then KernelConnDoc.myFinalize()
                KernelConnDoc = Nothing
            Next
            Call pKernelConnDocColl.Clear()
            ' Setting the collection to Nothing is what lets InitializeValues build it again.
            pKernelConnDocColl = Nothing
        End If
        ' On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Defaults to the connection of AutoCAD's current drawing. The kernel is activated and the UI
    ''' is updated only when the ID differs from the last one pushed. Example: push ID 4 and it is
    ''' stored. Ask for 4 again and nothing happens. If no connection is found, the stored ID
    ''' becomes -1, so a later request for 4 is pushed again.
    ''' </summary>
    Public Sub UpdateDrawingProperties(Optional ByRef KernelConnDoc As OOCKernelConnDoc = Nothing)
        ' On Error Resume Next

        Dim myDoc As OOCKernelConnDoc = Nothing

        If KernelConnDoc Is Nothing Then
            myDoc = getKernelConnDoc(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
        Else
            myDoc = KernelConnDoc
        End If
        If Not myDoc Is Nothing AndAlso myDoc.ID <> pKernelConnDocPreviousID Then
            Call myDoc.Kernel_setActive()
            OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc = myDoc
            ' The main UI takes the same connection object as the drawing properties.
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc = OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc
            pKernelConnDocPreviousID = myDoc.ID
        Else
            If myDoc Is Nothing Then
                pKernelConnDocPreviousID = -1
            End If
        End If

        ' On Error GoTo 0
    End Sub

    Public ReadOnly Property OOCThemeColl() As Collection
        Get
            Return OOC_UiMain.OOCConfigData.OOCThemeColl
        End Get
    End Property
    Public ReadOnly Property OOCObjectColl() As Collection
        Get
            Return OOC_UiMain.OOCConfigData.OOCObjectColl
        End Get
    End Property

    ''' <summary>
    ''' ThemeName must not be Nothing, since Trim is called on it. Blank input returns Nothing.
    ''' Matching is case-insensitive through ToUpper, and only the search name is trimmed, so a
    ''' stored theme name with spaces never matches. The first match wins.
    ''' </summary>
    Public Function getThemeByName(ByVal ThemeName As String) As OOCTheme
        Dim myOOCTheme As OOCTheme = Nothing
        Dim myThemeName As String

        ' On Error Resume Next

        If ThemeName.Trim.Length > 0 Then
            myThemeName = ThemeName.Trim.ToUpper
            If Not Me.OOCThemeColl Is Nothing Then
                For Each mytheme As OOCTheme In Me.OOCThemeColl
                    If mytheme.Name.ToUpper = myThemeName Then
                        myOOCTheme = mytheme
                        Exit For
                    End If
                Next
            End If
        End If
        getThemeByName = myOOCTheme

        ' On Error GoTo 0
    End Function
    ''' <summary>
    ''' Linear search comparing each connection's Name with the name derived from the drawing's
    ''' database. It returns Nothing when the collection or the drawing is Nothing, or when nothing
    ''' matches. It is Shared so the shared members can call it.
    ''' </summary>
    Private Shared Function getKernelConnDoc(ByRef Doc As Autodesk.AutoCAD.ApplicationServices.Document) As OOCKernelConnDoc
        Dim myKernelConnDoc As OOCKernelConnDoc = Nothing

        ' On Error Resume Next

        If Not pKernelConnDocColl Is Nothing AndAlso Not Doc Is Nothing Then
            For Each myKernelDoc As OOCKernelConnDoc In pKernelConnDocColl
                If myKernelDoc.Name = OOCKernelConnDoc.DocName_FromDocDB(Doc) Then
                    myKernelConnDoc = myKernelDoc
                    Exit For
                End If
            Next
        End If
        getKernelConnDoc = myKernelConnDoc

        ' On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns the live collection itself, which may be Nothing.
    ''' </summary>
    Public ReadOnly Property KernelConnDocColl() As Collection
        Get
            Return pKernelConnDocColl
        End Get
    End Property
    Public ReadOnly Property KernelConnDocActive() As OOCKernelConnDoc
        Get
            Return getKernelConnDoc(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as KernelConnDocActive, usable without an instance.
    ''' </summary>
    Public Shared ReadOnly Property KernelConnDocActive_shared() As OOCKernelConnDoc
        Get
            Return OOCKernelConnApp.getKernelConnDoc(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
        End Get
    End Property

    ''' <summary>
    ''' Requires InitializeValues to have created the collection. A new key is added and AutoCAD is
    ''' sent a redraw. KernelDoc_Added is raised whenever Err.Number is 0, which includes the case
    ''' where the key was already present.
    ''' </summary>
    Public Sub DocColl_AddDoc(ByRef Doc As OOCKernelConnDoc)
        ' On Error Resume Next

        If Not pKernelConnDocColl.Contains(Doc.Key) Then
            Call pKernelConnDocColl.Add(Doc, Doc.Key)
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_redraw" & vbCr)
        End If
        If Err.Number = 0 Then
            RaiseEvent KernelDoc_Added(Doc)
        End If
        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Document could not be added to KernelConnDoc-Collection", Err, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
        End If

        ' On Error GoTo 0
    End Sub
    ''' <summary>
    ''' The event fires before removal, so handlers run while the connection is still in the
    ''' collection. A key that is not present is ignored.
    ''' </summary>
    Public Sub DocColl_RemoveDoc(ByRef Doc As OOCKernelConnDoc)
        ' On Error Resume Next

        RaiseEvent KernelDoc_Removed(Doc.ID, Doc.Key, Doc.Name, Doc.UIListID)
        If pKernelConnDocColl.Contains(Doc.Key) Then
            Call pKernelConnDocColl.Remove(Doc.Key)
        End If

        ' On Error GoTo 0
    End Sub

    Public ReadOnly Property DgmEnabled() As Boolean
        Get
            Return pHMapDgmEnabled
        End Get
    End Property
    ''' <summary>
    ''' Forwards to the current drawing's connection. If none exists, it logs the drawing name, or
    ''' an empty name when there is no current drawing.
    ''' </summary>
    Public Shared Sub Kernel_FormShow()
        ' On Error Resume Next

        Dim myKernelConnDoc As OOCKernelConnDoc

        myKernelConnDoc = OOCKernelConnApp.getKernelConnDoc(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
        If Not myKernelConnDoc Is Nothing Then
            Call myKernelConnDoc.Kernel_FormShow()
        Else
            TORTERIOMessaging.MessageAdd2("Kernelobject for current drawing not found ('" & If(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current Is Nothing, "", TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name) & "')", Err, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
        End If

        ' On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Same lookup and error message as Kernel_FormShow, forwarding the debug-draw flag instead.
    ''' </summary>
    Public Shared Sub Kernel_setDebugDrawEnable(ByVal Value As Boolean)
        ' On Error Resume Next

        Dim myKernelConnDoc As OOCKernelConnDoc

        myKernelConnDoc = OOCKernelConnApp.getKernelConnDoc(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current)
        If Not myKernelConnDoc Is Nothing Then
            Call myKernelConnDoc.Kernel_setDebugDrawEnable(Value)
        Else
            TORTERIOMessaging.MessageAdd2("Kernelobject for current drawing not found ('" & If(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current Is Nothing, "", TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name) & "')", Err, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
        End If

        ' On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Finalizes the closing drawing's connection and HMapDGM. A drawing with no connection is only
    ''' logged.
    ''' </summary>
    Private Sub AcadDocMan_DocumentToBeDestroyed(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs) Handles pAcadDocMan.DocumentToBeDestroyed
        ' On Error Resume Next

        Dim KernelConnDoc As OOCKernelConnDoc

        KernelConnDoc = OOCKernelConnApp.getKernelConnDoc(e.Document)
        If Not KernelConnDoc Is Nothing Then
            Call KernelConnDoc.myFinalize()
            Call TORTERIO.HMap.HMapDGM.myFinalize()
        Else
            TORTERIOMessaging.MessageAdd2("There was an AcadDoc which was not registered within the KernelDocColl (" & e.Document.Name & ")", Err, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
        End If
        ' When at most one document remains in the manager, the drawing-properties view drops its
        ' connection.
        If CType(sender, Autodesk.AutoCAD.ApplicationServices.DocumentCollection).Count <= 1 Then
            OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc = Nothing
        End If

        ' On Error GoTo 0
    End Sub

    Private Sub AcadDocMan_DocumentCreated(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs) Handles pAcadDocMan.DocumentCreated
        ' On Error Resume Next

        Dim KernelConnDoc As OOCKernelConnDoc

        If Not e.Document Is Nothing Then
            ' Builds the connection for the new drawing, passing this instance. Only a failure is
            ' handled here.
            KernelConnDoc = New OOCKernelConnDoc(Me, e.Document, False)
            If Err.Number <> 0 Or KernelConnDoc Is Nothing Then
                TORTERIOMessaging.MessageAdd2("Document could not be connected to OOCKernel", Err, TORTERIOMessaging.MsgTypes.Errors, False, Nothing)
            End If
        End If

        ' On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Bound to both BecameCurrent and Activated. When both fire for the same drawing, the ID check
    ''' in UpdateDrawingProperties makes the second call do nothing.
    ''' </summary>
    Private Sub AcadDocMan_DocumentBecameCurrent(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs) Handles pAcadDocMan.DocumentBecameCurrent, pAcadDocMan.DocumentActivated
        ' On Error Resume Next

        Dim KernelConnDoc As OOCKernelConnDoc

        If Not e.Document Is Nothing Then
            ' Skips drawings that are not active, so the UI only follows the drawing the user is
            ' working in.
            If e.Document.IsActive Then
                KernelConnDoc = getKernelConnDoc(e.Document)
                If Not KernelConnDoc Is Nothing Then
                    Call Me.UpdateDrawingProperties(KernelConnDoc)
                End If
            End If
        End If

        ' On Error GoTo 0
    End Sub

End Class
End Namespace
