' Wraps one AutoCAD document and turns its raw database, command and editor events into a smaller
' set of filtered events. When a command starts, its name is recorded if it is on the watch list.
' The append, modify and erase handlers raise their own events only while a recorded command is
' active, and the append and modify handlers also need the command to be on their own list.
' Command end, cancel or failure clears the record, and an AUDIT run suppresses CommandEnded until
' AUDIT itself finishes. Selection add and remove events arm a one-shot quiescent-state handler,
' which reads the pickfirst set once and raises SelectionChanged.
Option Explicit On

Imports TORTERIO.TORTERIOTools

''' <summary>
''' Klasse zur effektiven Ereignisauswertung für einen ISHNEWS-AcadDoc
''' </summary>
Public Class OOCAcadDocEvents
    Private pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
    Private pAcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
    ''' <summary>
    ''' Holds the watched command as ";NAME;", or "" when none is active. The surrounding semicolons
    ''' make IndexOf on the watch lists match whole names only, so ";COPY;" is found in the append
    ''' list while ";MOVE;" is not.
    ''' </summary>
    Public pAcadCommandActive As String = "" ';oder CommandString.toupper+";"   --- ganzer Commandstring wird nicht weiter gemerkt! nur wichtige Befehle!
    ''' <summary>
    ''' Set when AUDIT starts and cleared when AUDIT ends or fails; while it is set,
    ''' AcadCommandEnded raises nothing.
    ''' </summary>
    Private pAcadCommandActive_AUDIT As Boolean = False
    Private pAcadDocED As Autodesk.AutoCAD.EditorInput.Editor = Nothing
    ''' <summary>
    ''' True while AcadDocED_EnteringQuiescentState is attached, so repeated selection events attach
    ''' it only once and removeEditorEvents knows whether to detach it.
    ''' </summary>
    Private pAcadDocED_WaitingForQuiescent As Boolean = False
    ''' <summary>
    ''' Commands recorded in pAcadCommandActive at start. ERASE appears only here, so during ERASE
    ''' only the erase handler can raise, because it checks for any active command rather than a
    ''' list.
    ''' </summary>
    Private Const pAcadCommandWatch_CommandStart As String = _
            ";GRIP_STRETCH;GRIP_MOVE;GRIP_ROTATE;GRIP_MIRROR;GRIP_SCALE;" & _
            "STRETCH;MOVE;ROTATE;SCALE;CHAMFER;COPY;OFFSET;PASTECLIP;PASTEORIG;ERASE;"
    ''' <summary>
    ''' Watched commands during which appended model space entities are reported.
    ''' </summary>
    Private Const pAcadCommandWatch_ObjectAppend As String = _
            ";GRIP_STRETCH;GRIP_MOVE;GRIP_ROTATE;GRIP_MIRROR;GRIP_SCALE;" & _
            "COPY;OFFSET;PASTECLIP;PASTEORIG;"
    ''' <summary>
    ''' Watched commands during which modified objects are reported; COPY, OFFSET and the paste
    ''' commands are absent, so modifications during them are ignored.
    ''' </summary>
    Private Const pAcadCommandWatch_ObjectModified As String = _
            ";GRIP_STRETCH;GRIP_MOVE;GRIP_ROTATE;GRIP_MIRROR;GRIP_SCALE;" & _
            "STRETCH;MOVE;ROTATE;SCALE;CHAMFER;"
    ''' <summary>
    ''' redefined Event after Object append
    ''' </summary>
    Public Event ObjectAppended(ByVal DBObject As Autodesk.AutoCAD.DatabaseServices.DBObject)
    ''' <summary>
    ''' redefined Event after Object modified
    ''' </summary>
    Public Event ObjectModified(ByVal DBObject As Autodesk.AutoCAD.DatabaseServices.DBObject)
    ''' <summary>
    ''' redefined Event after Object erased
    ''' </summary>
    Public Event ObjectErased(ByVal DBObject As Autodesk.AutoCAD.DatabaseServices.DBObject)
    ''' <summary>
    ''' redefined Event after Command ended, with AUDIT-Correction
    ''' </summary>
    Public Event CommandEnded(ByVal CommandName As String)
    ''' <summary>
    ''' redefined Event after changed SelectionSet
    ''' </summary>
    Public Event SelectionChanged(ByVal ObjIDs As Autodesk.AutoCAD.DatabaseServices.ObjectId())
    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, _
                   ByVal StartWithEventsEnabled As Boolean)
        pAcadDoc = AcadDoc
        If pAcadDoc Is Nothing Then
            ' With no document both fields are still Nothing, so these calls do nothing.
            removeDatabaseEvents()
            removeEditorEvents()
        Else
            Call activateDatabaseEvents()
            Call activateEditorEvents()
            ' Overrides the True set by activateDatabaseEvents: the handlers are attached either
            ' way but forward events only if StartWithEventsEnabled.
            pDBEventsActive = StartWithEventsEnabled
        End If
    End Sub
    ''' <summary>
    ''' manuelle deconstructor
    ''' </summary>
    Public Sub myFinalize()
        ' Must be called before the instance is dropped so that the editor, database and document
        ' no longer hold delegates to it; a pending quiescent handler is detached here too.
        removeEditorEvents()
        removeDatabaseEvents()
        pAcadDoc = Nothing
    End Sub
    Private pDBEventsActive As Boolean = False
    ''' <summary>
    ''' Only toggles the flag checked at the top of the object handlers; the handlers stay attached
    ''' and command tracking continues regardless.
    ''' </summary>
    Public Property DatabaseEventHandlingActive() As Boolean
        Get
            Return pDBEventsActive
        End Get
        Set(ByVal Value As Boolean)
            pDBEventsActive = Value
        End Set
    End Property
    ''' <summary>
    ''' Editor events count as active exactly when pAcadDocED is set, so the setter attaches or
    ''' detaches handlers instead of flipping a flag.
    ''' </summary>
    Public Property EditorEventHandlingActive() As Boolean
        Get
            Return pAcadDocED IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            ' Returns early when already in the requested state, so handlers are never attached
            ' twice.
            If value = (pAcadDocED IsNot Nothing) Then Exit Property
            If value Then
                ' anschalten
                Call activateEditorEvents()
            Else
                ' abschalten
                Call removeEditorEvents()
            End If
        End Set
    End Property
    Private Sub activateDatabaseEvents()
        ' The guard keeps a second call from adding duplicate handlers, which would raise each
        ' event twice.
        If pAcadDocDB Is Nothing Then
            Try
                pAcadDocDB = pAcadDoc.Database
                ' Clears any command remembered from earlier, so a stale name cannot let object
                ' events through.
                pAcadCommandActive = ""

                AddHandler pAcadDocDB.ObjectAppended, AddressOf AcadObject_Appended
                AddHandler pAcadDocDB.ObjectModified, AddressOf AcadObject_Modified
                AddHandler pAcadDocDB.ObjectErased, AddressOf AcadObject_Erased

                AddHandler pAcadDoc.CommandWillStart, AddressOf AcadCommandWillStart
                AddHandler pAcadDoc.CommandCancelled, AddressOf AcadCommandCancelled
                AddHandler pAcadDoc.CommandFailed, AddressOf AcadCommandFailed
                AddHandler pAcadDoc.CommandEnded, AddressOf AcadCommandEnded

                pDBEventsActive = True
            Catch ex As System.Exception
                ' Failures are reported through the messaging helper instead of being thrown, so
                ' the constructor still goes on to attach the editor events.
                TORTERIOMessaging.MessageAdd2("Fehler bei EventHandler-Aktiviertung", ex, _
                                         TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        End If
    End Sub
    Private Sub removeDatabaseEvents()
        If pAcadDocDB IsNot Nothing Then
            Try
                RemoveHandler pAcadDocDB.ObjectAppended, AddressOf AcadObject_Appended
                RemoveHandler pAcadDocDB.ObjectModified, AddressOf AcadObject_Modified
                RemoveHandler pAcadDocDB.ObjectErased, AddressOf AcadObject_Erased

                RemoveHandler pAcadDoc.CommandWillStart, AddressOf AcadCommandWillStart
                RemoveHandler pAcadDoc.CommandCancelled, AddressOf AcadCommandCancelled
                RemoveHandler pAcadDoc.CommandFailed, AddressOf AcadCommandFailed
                RemoveHandler pAcadDoc.CommandEnded, AddressOf AcadCommandEnded

                pAcadDocDB = Nothing
                pDBEventsActive = False
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei EventHandler-DeAktiviertung", ex, _
                                         TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        End If
    End Sub
    Private Sub activateEditorEvents()
        If pAcadDocED Is Nothing Then
            pAcadDocED = pAcadDoc.Editor
            AddHandler pAcadDocED.SelectionAdded, AddressOf AcadDocED_SelSetObjectAdded
            AddHandler pAcadDocED.SelectionRemoved, AddressOf AcadDocED_SelSetObjectRemoved
        End If
    End Sub
    Private Sub removeEditorEvents()
        If pAcadDocED IsNot Nothing Then
            RemoveHandler pAcadDocED.SelectionAdded, AddressOf AcadDocED_SelSetObjectAdded
            RemoveHandler pAcadDocED.SelectionRemoved, AddressOf AcadDocED_SelSetObjectRemoved
            ' Also detaches a quiescent handler that a selection change armed but that has not
            ' fired yet.
            If pAcadDocED_WaitingForQuiescent Then
                pAcadDocED_WaitingForQuiescent = False
                RemoveHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
            End If
            pAcadDocED = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Filled lazily on the first qualifying append and reused for every later comparison.
    ''' </summary>
    Private pModelSpaceObjectID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
    Private Sub AcadObject_Appended( _
                     ByVal sender As Object, _
                     ByVal e As Autodesk.AutoCAD.DatabaseServices.ObjectEventArgs)
        If Not pDBEventsActive Then Exit Sub
        ' Object events outside a recorded command are dropped.
        If pAcadCommandActive.Length = 0 Then Exit Sub
        ' Example: during GRIP_MOVE the value ";GRIP_MOVE;" is found in the append list, but
        ' during MOVE IndexOf of ";MOVE;" returns -1 and the append is ignored.
        If pAcadCommandWatch_ObjectAppend.IndexOf(pAcadCommandActive) < 0 Then Exit Sub
        If Not TypeOf e.DBObject Is Autodesk.AutoCAD.DatabaseServices.Entity Then Exit Sub
        Dim pEnt As Autodesk.AutoCAD.DatabaseServices.Entity = e.DBObject
        ' Block begin and end markers are skipped by their runtime type name.
        Select Case pEnt.GetType.Name
            Case "BlockBegin", "BlockEnd"
                Exit Sub
        End Select
        If Not pEnt.OwnerId.IsValid Then Exit Sub
        If Not pModelSpaceObjectID.IsValid Then
            pModelSpaceObjectID = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(pEnt.Database)
        End If
        '#############################################################
        'Event bei Objekt im Modelspace auswerten
        If pEnt.OwnerId <> pModelSpaceObjectID Then Exit Sub
        ' Reached only for entities owned directly by model space; entities appended to other
        ' owners are not reported.
        RaiseEvent ObjectAppended(e.DBObject)
    End Sub
    Private Sub AcadObject_Modified( _
                       ByVal sender As Object, _
                       ByVal e As Autodesk.AutoCAD.DatabaseServices.ObjectEventArgs)
        If Not pDBEventsActive Then Exit Sub
        If pAcadCommandActive.Length = 0 Then Exit Sub
        ' Unlike appends, modifications are not filtered by object type or owner; every object
        ' modified during a listed command is forwarded.
        If pAcadCommandWatch_ObjectModified.IndexOf(pAcadCommandActive) < 0 Then Exit Sub
        RaiseEvent ObjectModified(e.DBObject)
    End Sub
    Private Sub AcadObject_Erased( _
                      ByVal sender As Object, _
                      ByVal e As Autodesk.AutoCAD.DatabaseServices.ObjectErasedEventArgs)
        ' XDATA geprüft da wenn von TORTERIO_XDATA selbst gelöscht kein Ereignis ausgelöst wird,
        ' kritisch bei Stretch wobei dann eh nicht in pAcadCommandActive verzeichnet
        ' das PurgeErasedNod TORTERIO_XDATA darf aber auch kein Ereignis auslösen!
        If Not pDBEventsActive Then Exit Sub
        If e.DBObject Is Nothing Then Exit Sub
        Using pXData As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = e.DBObject.XData
            If pXData Is Nothing Then Exit Sub
            If pAcadCommandActive.Length = 0 Then Exit Sub
            ' Only objects that carry at least one XData entry, erased during any recorded command
            ' including ERASE, are reported; the buffer is disposed by Using before the event is
            ' raised.
            If pXData.AsArray.GetUpperBound(0) < 0 Then Exit Sub
        End Using
        ' Clearing the flag while subscribers run makes any object events their code triggers
        ' return at the top of each handler. It is then restored to True, the value it must have
        ' had to get here.
        pDBEventsActive = False
        RaiseEvent ObjectErased(e.DBObject)
        pDBEventsActive = True
    End Sub
    ' Commands
    Private Sub AcadCommandWillStart( _
                    ByVal sender As Object, _
                    ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        ' Uppercased and wrapped in semicolons to match the watch-list format, e.g. "move" becomes
        ' ";MOVE;".
        Dim pCommand As String = ";" & e.GlobalCommandName.ToUpper & ";"
        If pAcadCommandWatch_CommandStart.IndexOf(pCommand) >= 0 Then
            pAcadCommandActive = pCommand
        Else
            ' An unwatched command leaves pAcadCommandActive unchanged; AUDIT also arms the
            ' suppression flag.
            If pCommand = ";AUDIT;" Then pAcadCommandActive_AUDIT = True
        End If
    End Sub
    ''' <summary>
    ''' A cancelled command is handled as an ended one: CommandEnded is raised unless AUDIT is
    ''' running, and the recorded command is cleared.
    ''' </summary>
    Private Sub AcadCommandCancelled( _
                    ByVal sender As Object, _
                    ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        'ignore- like AcadCommandEnded
        Call AcadCommandEnded(sender, e)
    End Sub
    Private Sub AcadCommandFailed( _
                    ByVal sender As Object, _
                    ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        ' A failed command raises no CommandEnded. A failed AUDIT clears the audit flag.
        If e.GlobalCommandName.ToUpper = "AUDIT" Then pAcadCommandActive_AUDIT = False
        ' Cleared so that object events after the failure are no longer forwarded.
        pAcadCommandActive = ""
    End Sub
    Private Sub AcadCommandEnded( _
                   ByVal sender As Object, _
                   ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        ' While AUDIT runs no CommandEnded is raised, not even for AUDIT's own end, which only
        ' clears the flag.
        If Not pAcadCommandActive_AUDIT Then
            RaiseEvent CommandEnded(e.GlobalCommandName)
        Else
            If e.GlobalCommandName.ToUpper = "AUDIT" Then pAcadCommandActive_AUDIT = False
        End If
        ' Cleared on every end, so object events arriving after the command are dropped.
        pAcadCommandActive = ""
    End Sub
    ' Selection
    Private Sub AcadDocED_SelSetObjectAdded( _
                     ByVal sender As Object, _
                     ByVal e As Autodesk.AutoCAD.EditorInput.SelectionAddedEventArgs)
        ' Selection can change many times in one operation; only the first change attaches the
        ' handler, and later ones just keep the flag set.
        If Not pAcadDocED_WaitingForQuiescent Then
            AddHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
        End If
        pAcadDocED_WaitingForQuiescent = True
    End Sub
    Private Sub AcadDocED_SelSetObjectRemoved( _
                     ByVal sender As Object, _
                     ByVal e As Autodesk.AutoCAD.EditorInput.SelectionRemovedEventArgs)
        If Not pAcadDocED_WaitingForQuiescent Then
            AddHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
        End If
        pAcadDocED_WaitingForQuiescent = True
    End Sub
    Private Sub AcadDocED_EnteringQuiescentState( _
                    ByVal sender As Object, _
                    ByVal e As System.EventArgs)
        ' Detached first so each armed wait yields exactly one evaluation; the next selection
        ' change arms it again.
        pAcadDocED_WaitingForQuiescent = False
        RemoveHandler pAcadDocED.EnteringQuiescentState, AddressOf AcadDocED_EnteringQuiescentState
        Try
            Dim pPromptSelRes As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = pAcadDocED.SelectImplied ' Get the active selection set
            If pPromptSelRes IsNot Nothing AndAlso pPromptSelRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                Dim pAcadSelectionSet As Autodesk.AutoCAD.EditorInput.SelectionSet = pPromptSelRes.Value
                ' An OK result with an empty set raises nothing, while any other status raises
                ' SelectionChanged with Nothing, so subscribers must handle a null array.
                If pAcadSelectionSet IsNot Nothing AndAlso pAcadSelectionSet.GetObjectIds.Length > 0 Then
                    RaiseEvent SelectionChanged(pAcadSelectionSet.GetObjectIds)
                End If
            Else
                RaiseEvent SelectionChanged(Nothing)
            End If
        Catch ex As System.Exception
            ' Errors while reading the selection are reported, not rethrown, and the wait state
            ' has already been reset.
            TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung von PickFirstSelSet", ex, _
                                     TORTERIOMessaging.MsgTypes.AllErrors, False, Nothing)
        End Try
    End Sub
    '##########################################################
End Class
