' Hosts the UC_OOCConfig editor in a window that does not block its owner, and prompts to save
' unsaved edits. Initialize stores the owner and hands the config data to the control before
' showing the form. myFinalize clears that data and hides the form. Closing with unsaved changes
' prompts to save, and a changed object structure reloads the config data and kernel connection.
' Hiding the form with unsaved changes runs the same closing logic through a flag.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.OOC.OOCAcad

Public Class F_OOCConfig

    Private pFormOwner As System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Set only while VisibleChanged replays the closing logic; it lets FormClosing prompt although
    ''' the form is already hidden.
    ''' </summary>
    Private pCloseFromAutoCAD_Quit As Boolean = False

    Public Function Initialize(ByRef Owner As System.Windows.Forms.IWin32Window, _
                               ByRef OOCConfigData As OOCConfig.OOCConfigData) As Boolean
        'Settings
        Initialize = True
        pFormOwner = Owner
        'UserControl
        UC_OOCConfig.ConfigData = OOCConfigData

        'Anzeige des Formulars
        myShow()

    End Function

    Public Sub myFinalize()

        'Configuration komplett null setzen
        UC_OOCConfig.ConfigData = Nothing

        myHide()

    End Sub

    Public Sub myShow()

        If Visible = False Then
            Show(pFormOwner)
            Visible = True
        End If

    End Sub

    Public Sub myHide()

        If Visible = True Then
            Visible = False
        End If

    End Sub

    Public ReadOnly Property IsInitialized() As Boolean
        Get
            ' Needs both the owner and the control's data, so it turns False after myFinalize
            ' clears the data.
            IsInitialized = pFormOwner IsNot Nothing AndAlso UC_OOCConfig.ConfigData IsNot Nothing
        End Get
    End Property

    Private Sub F_OOCConfig_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Visible covers a user close; for an already hidden form only the replay flag lets the
        ' prompt run.
        If (Visible Or pCloseFromAutoCAD_Quit) AndAlso UC_OOCConfig.ChangesNotSaved Then
            'Änderungen speichern ?
            Dim tMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.YesNoCancel
            Dim tMsgStr As String = "Änderungen nicht gesichert, speichern (JA), nicht speichern (NEIN) oder zurück zum Editor (Abbrechen) ?"
            ' In replay mode the Cancel choice is dropped, leaving Yes/No.
            If pCloseFromAutoCAD_Quit Then
                tMsgBoxStyle = MsgBoxStyle.YesNo
                tMsgStr = "Änderungen nicht gesichert, speichern (JA) oder nicht speichern (NEIN) ?"
            End If

            Select Case MsgBox(tMsgStr, tMsgBoxStyle)
                Case vbYes
                    'User will Werte sichern
                    Cursor = Cursors.WaitCursor
                    Dim tStatus As Boolean = UC_OOCConfig.SaveAll()
                    ' A failed save logs an error and cancels the close, so the edits stay in the
                    ' editor.
                    If Not tStatus Then
                        TORTERIOMessaging.MessageAdd2("Fehler beim Sichern aufgetreten", Nothing, TORTERIOMessaging.MsgTypes.Error, True, Nothing)
                        e.Cancel = True
                    End If
                    Cursor = Cursors.Default

                Case vbNo
                    'User will Werte NICHT sichern, weitermachen wie bis jetzt

                Case vbCancel
                    'User will noch weiter korrigieren
                    e.Cancel = True

            End Select
        End If
        ' Reloading the configuration and kernel connection runs only when the object structure
        ' changed and the editor closes.
        If Not e.Cancel AndAlso (Me.Visible Or pCloseFromAutoCAD_Quit) AndAlso UC_OOCConfig.ObjectStructureChanged Then
            ' Config data is reloaded before the kernel connection; an exception from either is
            ' logged and does not cancel the close.
            Try
                OOC_UiMain.OOCInitialize.InitializeValues_ConfigData(True)
                OOC_UiMain.pKernelConnApp.InitializeValues(True)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Fehler bei Einlesen der DatenbankConfig.)", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End Try
        End If

    End Sub

    Private Sub F_OOCConfig_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Runs only after a close that was not cancelled.
        UC_OOCConfig.myFinalize()
    End Sub

    Private Sub F_OOCConfig_VisibleChanged(sender As Object, e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible = False AndAlso UC_OOCConfig.ChangesNotSaved Then
            pCloseFromAutoCAD_Quit = True
            ' The handler gets Nothing as sender and fresh arguments; any Cancel it sets is not
            ' read afterwards.
            F_OOCConfig_FormClosing(Nothing, New FormClosingEventArgs(CloseReason.ApplicationExitCall, False))
            ' Reset at once so later closes of a visible form get the three-way prompt again.
            pCloseFromAutoCAD_Quit = False
        End If
    End Sub

End Class
