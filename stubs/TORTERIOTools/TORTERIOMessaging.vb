' Stand-in for the maker's helper library TORTERIO.TORTERIOTools: numbered message list (TORTERIOMessaging). Not the real product.
Imports System.IO

Namespace TORTERIO.TORTERIOTools

    ''' <summary>
    ''' One process-wide list of numbered messages. IDs start at 1 and grow by one per message.
    ''' A message has a type made of a severity part (low byte, see MsgTypes.All) and channel flags.
    ''' </summary>
    Public Module TORTERIOMessaging

        <Flags>
        Public Enum MsgTypes As Integer
            ' severity part (low byte); a type without any severity bit gets one when it is added
            Auto = 0
            OK = 0
            Standard = 1
            Hint = 2
            Warning = 4
            Err = 8
            Exception = 16
            ErrFatal = 32
            NotImplemented = 64
            Debug = 128
            All = 255
            ' spellings of the same severities
            W = Warning
            Warn = Warning
            IsWarning = Warning
            Exclamation = Warning
            [Error] = Err
            Errors = Err
            IsError = Err
            vbError = Err
            Message_Error_Exception = Err Or Exception
            Message_Warning_Standard = Warning Or Standard
            Err_ALL = Err Or Exception Or ErrFatal
            AllErrors = Err Or Exception Or ErrFatal
            ' channels / sources
            Internal = &H100
            Kernel = &H200
            E0_GUI = &H400
            AcadMessages = &H800          ' echoed to the command line when added
            MsgLine = &H1000              ' echoed to the command line when added
            LogFile = &H2000              ' also appended to the log file
            Dev = &H4000
            MB_App_OOCAcadConn = &H8000
            Hint_ShowAsNotice = &H10000 Or Hint   ' echoed to the command line when added
            Hint_DeleteDoubles = &H20000 Or Hint  ' not added again if the same text is listed
            ERRTYP_SILENTERROR = &H40000          ' recorded only: not shown, not counted as error
            TORTERIOAll = &H7FFFFFFF
        End Enum

        Private Const SeverityMask As Integer = &HFF
        Private Const ErrorMask As Integer = MsgTypes.Err Or MsgTypes.Exception Or MsgTypes.ErrFatal Or MsgTypes.NotImplemented

        Friend Class TORTERIOMessage
            Public ID As Long
            Public MsgType As MsgTypes
            Public Text As String
            Public Source As String
            Public Detail As String
            Public Time As DateTime
            Public ReadOnly Property IsError As Boolean
                Get
                    Return (CInt(MsgType) And ErrorMask) <> 0
                End Get
            End Property
            Public ReadOnly Property TypeName As String
                Get
                    Dim t As Integer = CInt(MsgType)
                    If (t And MsgTypes.ErrFatal) <> 0 Then Return "Fatal"
                    If (t And MsgTypes.Exception) <> 0 Then Return "Exception"
                    If (t And MsgTypes.Err) <> 0 Then Return "Fehler"
                    If (t And MsgTypes.NotImplemented) <> 0 Then Return "Nicht umgesetzt"
                    If (t And MsgTypes.Warning) <> 0 Then Return "Warnung"
                    If (t And MsgTypes.Hint) <> 0 Then Return "Hinweis"
                    If (t And MsgTypes.Debug) <> 0 Then Return "Debug"
                    Return "Info"
                End Get
            End Property
            Public Function FullText() As String
                Dim s As String = Text
                If Not String.IsNullOrEmpty(Detail) Then s &= " (" & Detail & ")"
                If Not String.IsNullOrEmpty(Source) Then s &= " [" & Source & "]"
                Return s
            End Function
        End Class

        Private ReadOnly pLock As New Object
        Private ReadOnly pMessages As New List(Of TORTERIOMessage)
        Private pLastID As Long = 0

        ' messages of type LogFile are appended to this file
        Private ReadOnly LogFileName As String = Path.Combine(Path.GetTempPath(), "TORTERIOMessages.log")

        ''' <summary>Adds a message with a source text and an optional exception/Err object.</summary>
        Public Function MessageAdd(ByVal Msg As String, Optional ByVal Source As String = "", Optional ByVal ex As Object = Nothing) As Long
            Return AddInternal(Msg, Source, ex, MsgTypes.Auto, False, Nothing)
        End Function

        ''' <summary>
        ''' Adds a message. ex may be an Exception, VB's Err object, a text, or (when the caller
        ''' leaves the type out) a MsgTypes value. ShowNow shows it at once. Returns its ID.
        ''' </summary>
        Public Function MessageAdd2(ByVal Msg As String, Optional ByVal ex As Object = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.Auto,
                                    Optional ByVal ShowNow As Boolean = False, Optional ByVal Owner As IWin32Window = Nothing) As Long
            If MsgType = MsgTypes.Auto AndAlso ex IsNot Nothing AndAlso ex.GetType.IsEnum Then
                MsgType = CType(CInt(ex), MsgTypes)
                ex = Nothing
            End If
            Dim id As Long = AddInternal(Msg, "", ex, MsgType, ShowNow, Owner)
            Return id
        End Function

        Private Function AddInternal(Msg As String, Source As String, ex As Object, MsgType As MsgTypes, ShowNow As Boolean, Owner As IWin32Window) As Long
            Dim detail As String = ""
            Dim isException As Boolean = False
            If TypeOf ex Is System.Exception Then
                detail = CType(ex, System.Exception).Message
                isException = True
            ElseIf TypeOf ex Is ErrObject Then
                Dim eo As ErrObject = CType(ex, ErrObject)
                If eo.Number <> 0 Then
                    detail = eo.Description & " (" & eo.Number.ToString & ")"
                    isException = True
                End If
            ElseIf TypeOf ex Is String Then
                detail = CStr(ex)
            End If

            Dim t As Integer = CInt(MsgType)
            If (t And SeverityMask) = 0 AndAlso (t And MsgTypes.ERRTYP_SILENTERROR) = 0 Then
                t = t Or If(isException, CInt(MsgTypes.Exception), CInt(MsgTypes.Err))
            End If

            Dim m As TORTERIOMessage
            SyncLock pLock
                If (t And MsgTypes.Hint_DeleteDoubles) = MsgTypes.Hint_DeleteDoubles Then
                    Dim same As TORTERIOMessage = pMessages.FindLast(Function(x) x.Text = If(Msg, ""))
                    If same IsNot Nothing Then Return same.ID
                End If
                pLastID += 1
                m = New TORTERIOMessage With {.ID = pLastID, .MsgType = CType(t, MsgTypes), .Text = If(Msg, ""),
                                               .Source = If(Source, ""), .Detail = detail, .Time = DateTime.Now}
                pMessages.Add(m)
            End SyncLock

            If (t And (MsgTypes.AcadMessages Or MsgTypes.MsgLine Or (MsgTypes.Hint_ShowAsNotice And Not MsgTypes.Hint))) <> 0 Then
                WriteToCommandLine(m.TypeName & ": " & m.FullText())
            End If
            If (t And MsgTypes.LogFile) <> 0 Then
                Try
                    File.AppendAllText(LogFileName, m.Time.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & m.ID.ToString & vbTab & m.TypeName & vbTab & m.FullText() & Environment.NewLine)
                Catch
                End Try
            End If
            If ShowNow Then MessagesShow(m.ID - 1, MsgTypes.TORTERIOAll, Owner, False, False)
            Return m.ID
        End Function

        Private Function Matches(m As TORTERIOMessage, Types As MsgTypes) As Boolean
            Dim mask As Integer = CInt(Types)
            If mask = 0 OrElse (mask And SeverityMask) = SeverityMask Then Return True
            Return (CInt(m.MsgType) And mask) <> 0
        End Function

        ''' <summary>ID of the last message of the given types (0 when there is none).</summary>
        Public Function MessagesLastID(Optional ByVal Types As MsgTypes = MsgTypes.TORTERIOAll) As Long
            SyncLock pLock
                For i As Integer = pMessages.Count - 1 To 0 Step -1
                    If Matches(pMessages(i), Types) Then Return pMessages(i).ID
                Next
            End SyncLock
            Return 0
        End Function

        ''' <summary>True if an error message was added after the message with ID FromID.</summary>
        Public Function MessagesErrOccured(ByVal FromID As Long) As Boolean
            SyncLock pLock
                For i As Integer = pMessages.Count - 1 To 0 Step -1
                    If pMessages(i).ID <= FromID Then Exit For
                    If pMessages(i).IsError AndAlso (CInt(pMessages(i).MsgType) And MsgTypes.ERRTYP_SILENTERROR) = 0 Then Return True
                Next
            End SyncLock
            Return False
        End Function

        ''' <summary>The messages after FromID of the given types, oldest first.</summary>
        Private Function MessagesGet(ByVal FromID As Long, Optional ByVal Types As MsgTypes = MsgTypes.TORTERIOAll) As List(Of TORTERIOMessage)
            SyncLock pLock
                Return pMessages.Where(Function(m) m.ID > FromID AndAlso Matches(m, Types)).ToList()
            End SyncLock
        End Function

        ''' <summary>
        ''' Writes the messages after FromID (of the given types, silent ones left out) to the host's
        ''' command line and, unless CommandLineOnly, shows them in a list window (modal if Modal).
        ''' </summary>
        Public Sub MessagesShow(ByVal FromID As Long, Optional ByVal Types As MsgTypes = MsgTypes.TORTERIOAll, Optional ByVal Owner As IWin32Window = Nothing,
                                Optional ByVal CommandLineOnly As Boolean = False, Optional ByVal Modal As Boolean = False)
            Dim lst As List(Of TORTERIOMessage) = MessagesGet(FromID, Types).Where(Function(m) (CInt(m.MsgType) And MsgTypes.ERRTYP_SILENTERROR) = 0).ToList()
            If lst.Count = 0 Then Return
            Dim sb As New System.Text.StringBuilder
            For Each m As TORTERIOMessage In lst
                sb.Append(vbLf & m.ID.ToString & " " & m.TypeName & ": " & m.FullText())
            Next
            WriteToCommandLine(sb.ToString)
            If CommandLineOnly Then Return
            Try
                Dim frm As New MessagesForm(lst)
                If Modal Then
                    frm.ShowDialog(Owner)
                    frm.Dispose()
                Else
                    frm.Show(Owner)
                End If
            Catch ex As System.Exception
                ' no display: the command line has the messages
            End Try
        End Sub

        Private Sub WriteToCommandLine(Text As String)
            Try
                Dim doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                If doc IsNot Nothing Then
                    doc.Editor.WriteMessage(If(Text.StartsWith(vbLf), Text, vbLf & Text))
                    Return
                End If
            Catch
            End Try
            Console.WriteLine(Text.TrimStart(CChar(vbLf)))
        End Sub

        ''' <summary>The window of MessagesShow: one row per message.</summary>
        Private Class MessagesForm
            Inherits Form
            Private ReadOnly List As ListBox
            Friend Sub New(Messages As IEnumerable(Of TORTERIOMessage))
                Me.Text = "Meldungen"
                Me.Size = New Size(700, 300)
                Me.StartPosition = FormStartPosition.CenterScreen
                List = New ListBox With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True, .IntegralHeight = False}
                For Each m As TORTERIOMessage In Messages
                    List.Items.Add(m.ID.ToString & "  " & m.TypeName & ": " & m.FullText())
                Next
                Dim btn As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                AddHandler btn.Click, Sub() Me.Close()
                Me.Controls.Add(List)
                Me.Controls.Add(btn)
                Me.AcceptButton = btn
            End Sub
        End Class
    End Module

    ''' <summary>Error type IDs (reached through Imports ...TORTERIOExceptions.ErrTypeIDs).</summary>
    Public Class TORTERIOExceptions
        Public Enum ErrTypeIDs As Integer
            mta_Warning = MsgTypes.Warning
        End Enum
    End Class

End Namespace
