' Stand-in for the CAD host (AutoCAD): the running session - plug-in loading, command registry, command line. Not the real product.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Namespace AcadHost

    ''' <summary>
    ''' One host session: the application with its documents, the loaded plug-ins and their commands, and the
    ''' command line. A typed line is a command name (case-insensitive, optional leading "_" / "." / "'");
    ''' while a command runs, each prompt takes the next line ("" = Enter, "ESC" = cancel).
    ''' </summary>
    Public Class HostSession
        Friend Const ProductRootKey As String = "SOFTWARE\Autodesk\AutoCAD\R24.0\ACAD-4101:407"

        Private Shared sCurrent As HostSession

        Private Class CommandEntry
            Public GlobalName As String
            Public Flags As CommandFlags
            Public Method As MethodInfo
            Public Builtin As Action(Of Document)
        End Class

        Private ReadOnly pOutput As New Text.StringBuilder()
        Private ReadOnly pQueue As New LinkedList(Of String)()
        Private ReadOnly pCommands As New Dictionary(Of String, CommandEntry)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly pExtensions As New List(Of IExtensionApplication)()
        Private ReadOnly pInstances As New Dictionary(Of String, Object)()
        Private pInteractive As Boolean
        Private pStdin As Collections.Concurrent.BlockingCollection(Of String)
        Private pEcho As Boolean = True
        Private pAtLineStart As Boolean = True
        Private pDepth As Integer
        Private pCancelled As Boolean
        Private pQuit As Boolean

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As HostSession
            Get
                Return sCurrent
            End Get
        End Property

        ''' <summary>Everything written to the command line (also echoed to Console.Out).</summary>
        Public ReadOnly Property Output As Text.StringBuilder
            Get
                Return pOutput
            End Get
        End Property

        ''' <summary>Starts the host (a previous session's documents are dropped without events): system variables reset, the application with one new drawing "Drawing1.dwg", the host commands.</summary>
        Public Shared Function Start() As HostSession
            Dim s As New HostSession()
            sCurrent = s
            SystemVariables.Reset()
            WriteRegistry()
            Core.Application.pMainWindow = New Autodesk.AutoCAD.Windows.Window()
            Core.Application.pComApp = New Autodesk.AutoCAD.Interop.AcadApplication()
            Core.Application.pDocMgr = New DocumentCollection()
            HostCommands.Register(s)
            Core.Application.pDocMgr.Add("")
            Return s
        End Function

        ''' <summary>The product key the host keeps in the machine registry (ProductName is read by plug-ins).</summary>
        Private Shared Sub WriteRegistry()
            Try
                Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(ProductRootKey)
                    k.SetValue("ProductName", "AutoCAD 2021")
                    k.SetValue("Release", "24.0s")
                End Using
            Catch ex As System.Exception
                Console.Error.WriteLine("AcadHost: registry key not written: " & ex.Message)
            End Try
        End Sub

#Region "plug-ins"
        ''' <summary>Loads a plug-in: its commands are registered, then every IExtensionApplication is initialised (errors are printed).</summary>
        Public Sub LoadPlugin(dllPath As String)
            Dim asm As Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(dllPath))
            RegisterCommands(asm)
            For Each t In LoadableTypes(asm)
                If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(t) Then
                    Try
                        Dim app = CType(Activator.CreateInstance(t, True), IExtensionApplication)
                        pExtensions.Add(app)
                        app.Initialize()
                    Catch ex As System.Exception
                        ReportException("Initialize of " & t.FullName, ex)
                    End Try
                End If
            Next
        End Sub

        Private Shared Function LoadableTypes(asm As Assembly) As IEnumerable(Of Type)
            Try
                Return asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Return ex.Types.Where(Function(t) t IsNot Nothing)
            End Try
        End Function

        ''' <summary>Registers every CommandMethod of the assembly under its global name (also "group.name" and the local name).</summary>
        Public Sub RegisterCommands(asm As Assembly)
            For Each t In LoadableTypes(asm)
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        Dim e As New CommandEntry With {.GlobalName = a.GlobalName, .Flags = a.Flags, .Method = m}
                        pCommands(a.GlobalName) = e
                        If Not String.IsNullOrEmpty(a.GroupName) Then pCommands(a.GroupName & "." & a.GlobalName) = e
                        ' LocalizedNameId is registered here as a command name exactly as written;
                        ' in AutoCAD it is a resource id that gets looked up to find the localized
                        ' name, so it is not typed as it stands.
                        If Not String.IsNullOrEmpty(a.LocalizedNameId) Then pCommands(a.LocalizedNameId) = e
                    Next
                Next
            Next
        End Sub

        Friend Sub AddBuiltin(name As String, body As Action(Of Document), Optional flags As CommandFlags = CommandFlags.Modal)
            pCommands(name) = New CommandEntry With {.GlobalName = name, .Flags = flags, .Builtin = body}
        End Sub

        ''' <summary>Calls Terminate of every loaded extension application.</summary>
        Public Sub Terminate()
            For Each app In pExtensions
                Try
                    app.Terminate()
                Catch ex As System.Exception
                    ReportException("Terminate of " & app.GetType().FullName, ex)
                End Try
            Next
            pExtensions.Clear()
        End Sub
#End Region

#Region "command line"
        ''' <summary>Feeds typed lines; returns what the command line showed meanwhile.</summary>
        Public Function RunLines(ParamArray lines() As String) As String
            Dim start As Integer = pOutput.Length
            For Each l In lines
                pQueue.AddLast(If(l, ""))
            Next
            ProcessQueue()
            Return pOutput.ToString(start, pOutput.Length - start)
        End Function

        ''' <summary>Types lines ahead without running them: the prompts of the next command (also one that a palette
        ''' button starts) take them, as when a user types before the prompt shows.</summary>
        Public Sub TypeAhead(ParamArray lines() As String)
            For Each l In lines
                pQueue.AddLast(If(l, ""))
            Next
        End Sub

        ''' <summary>Reads command lines from the reader until QUIT or end of input; windows stay responsive meanwhile.</summary>
        Public Sub RunInteractive(input As IO.TextReader)
            pInteractive = True
            pEcho = Console.IsInputRedirected
            pStdin = New Collections.Concurrent.BlockingCollection(Of String)()
            Dim reader As New Threading.Thread(Sub()
                                                   Do
                                                       Dim l As String = input.ReadLine()
                                                       If l Is Nothing Then Exit Do
                                                       pStdin.Add(l)
                                                   Loop
                                                   pStdin.CompleteAdding()
                                               End Sub) With {.IsBackground = True}
            reader.Start()
            Do While Not pQuit
                If pQueue.Count = 0 Then
                    If Not EndsWithCommandPrompt() Then WritePrompt("Command: ")
                    Dim l As String = NextLine()
                    If l Is Nothing Then Exit Do
                    Echo(l)
                    RunCommandLine(l)
                Else
                    ProcessQueue()
                End If
            Loop
            pInteractive = False
        End Sub

        Private Sub ProcessQueue()
            If pProcessing Then Return
            pProcessing = True
            Try
                ProcessQueueLoop()
            Finally
                pProcessing = False
            End Try
        End Sub

        Private Sub ProcessQueueLoop()
            Do While Not pQuit AndAlso pQueue.Count > 0
                Dim l As String = pQueue.First.Value
                pQueue.RemoveFirst()
                If Not EndsWithCommandPrompt() Then WritePrompt("Command: ")
                Echo(l)
                RunCommandLine(l)
                PumpEvents()
            Loop
            If pQuit Then pQueue.Clear()
        End Sub

        ''' <summary>Next typed line: queued lines first, then (interactive) standard input; Nothing when none is left.</summary>
        Private Function NextLine() As String
            If pQueue.Count > 0 Then
                Dim l As String = pQueue.First.Value
                pQueue.RemoveFirst()
                Return l
            End If
            If Not pInteractive OrElse pStdin Is Nothing Then Return Nothing
            Do
                Dim l As String = Nothing
                If pStdin.TryTake(l, 20) Then Return l
                If pStdin.IsCompleted Then Return Nothing
                PumpEvents()
                If pQueue.Count > 0 Then Return NextLine()
            Loop
        End Function

        ''' <summary>Text for the command line (SendStringToExecute, COM SendCommand): each line end or space (outside
        ''' parentheses and quotes) ends one input; the inputs run when the current command ends, before later typed lines.</summary>
        Friend Sub QueueCommandString(text As String)
            Dim tokens As New List(Of String)
            Dim cur As New Text.StringBuilder()
            Dim paren As Integer = 0
            Dim quoted As Boolean = False
            Dim t As String = text.Replace(vbCrLf, vbLf)
            For Each c As Char In t
                If c = ChrW(3) OrElse c = ChrW(27) Then Continue For
                If c = """"c Then quoted = Not quoted
                If c = "("c AndAlso Not quoted Then paren += 1
                If c = ")"c AndAlso Not quoted Then paren -= 1
                If (c = vbCr(0) OrElse c = vbLf(0) OrElse c = " "c) AndAlso paren <= 0 AndAlso Not quoted Then
                    tokens.Add(cur.ToString())
                    cur.Clear()
                Else
                    cur.Append(c)
                End If
            Next
            If cur.Length > 0 Then tokens.Add(cur.ToString())
            Dim anchor As LinkedListNode(Of String) = pSentAnchor
            For Each tok In tokens
                anchor = If(anchor Is Nothing, pQueue.AddFirst(tok), pQueue.AddAfter(anchor, tok))
            Next
            pSentAnchor = anchor
            If pDepth = 0 AndAlso Not pInteractive Then ProcessQueue()
        End Sub

        Private pSentAnchor As LinkedListNode(Of String)
        Private pProcessing As Boolean

        ''' <summary>Runs one command line.</summary>
        Private Sub RunCommandLine(line As String)
            pSentAnchor = Nothing
            Dim t As String = line.Trim()
            If t.Length = 0 OrElse t.ToUpperInvariant() = "ESC" Then Return
            Dim e As CommandEntry = Nothing
            If t.StartsWith("(") AndAlso pCommands.TryGetValue(t, e) Then
                RunCommand(e)
                Return
            End If
            ' This stub cannot evaluate AutoLISP. A parenthesised line runs only if exactly that
            ' text was registered as a command key, and any other one is reported as a missing
            ' function. AutoCAD evaluates the expression instead.
            If t.StartsWith("(") Then
                WriteOut("; error: no function definition: " & t.Trim("("c, ")"c).Split(" "c)(0).ToUpperInvariant() & vbLf)
                Return
            End If
            Dim name As String = t.TrimStart("'"c, "_"c, "."c, "'"c)
            If Not pCommands.TryGetValue(name, e) Then
                WriteOut("Unknown command """ & name.ToUpperInvariant() & """.  Press F1 for help." & vbLf)
                Return
            End If
            RunCommand(e)
        End Sub

        Private Sub RunCommand(e As CommandEntry)
            Dim dm As DocumentCollection = Core.Application.pDocMgr
            Dim doc As Document = dm.MdiActiveDocument
            If doc Is Nothing AndAlso e.Builtin Is Nothing Then
                WriteOut("No drawing is open." & vbLf)
                Return
            End If
            Dim outerCancelled As Boolean = pCancelled
            pCancelled = False
            pDepth += 1
            Dim outcome As Integer = 0
            Dim transparent As Boolean = pDepth > 1
            If doc IsNot Nothing Then
                If e.Builtin Is Nothing AndAlso (e.Flags And CommandFlags.UsePickSet) = 0 AndAlso Not transparent Then doc.Editor.SetImpliedSelection(New Autodesk.AutoCAD.DatabaseServices.ObjectId() {})
                doc.OnCommandWillStart(e.GlobalName)
            End If
            Dim lck As DocumentLock = If(doc IsNot Nothing AndAlso (e.Flags And CommandFlags.Session) = 0, doc.LockDocument(), Nothing)
            Try
                If e.Builtin IsNot Nothing Then
                    e.Builtin(doc)
                Else
                    Dim target As Object = Nothing
                    If Not e.Method.IsStatic Then
                        Dim key As String = If(doc IsNot Nothing, doc.GetHashCode().ToString(), "") & "|" & e.Method.DeclaringType.AssemblyQualifiedName
                        If Not pInstances.TryGetValue(key, target) Then
                            target = Activator.CreateInstance(e.Method.DeclaringType, True)
                            pInstances(key) = target
                        End If
                    End If
                    e.Method.Invoke(target, Nothing)
                End If
                If pCancelled Then outcome = 1
            Catch ex As System.Exception
                ReportException(e.GlobalName, ex)
                outcome = 2
            Finally
                If lck IsNot Nothing Then lck.Dispose()
            End Try
            pDepth -= 1
            pCancelled = outerCancelled
            If doc IsNot Nothing AndAlso dm.Cast(Of Document).Contains(doc) Then
                If e.Builtin Is Nothing AndAlso (e.Flags And CommandFlags.UsePickSet) <> 0 AndAlso (e.Flags And CommandFlags.Redraw) = 0 AndAlso Not transparent Then
                    doc.Editor.SetImpliedSelection(New Autodesk.AutoCAD.DatabaseServices.ObjectId() {})
                End If
                doc.OnCommandFinished(e.GlobalName, outcome)
            End If
            Dim active As Document = dm.MdiActiveDocument
            If pDepth = 0 AndAlso active IsNot Nothing Then active.Editor.OnEnteringQuiescentState()
        End Sub

        Private Sub ReportException(what As String, ex As System.Exception)
            Dim inner As System.Exception = ex
            Do While TypeOf inner Is TargetInvocationException AndAlso inner.InnerException IsNot Nothing
                inner = inner.InnerException
            Loop
            WriteOut(vbLf & "Exception in " & what & ": " & inner.GetType().FullName & ": " & inner.Message & vbLf)
            Console.Error.WriteLine(inner.ToString())
        End Sub

        Friend Sub RequestQuit()
            pQuit = True
        End Sub

        ''' <summary>Prompt of a running command: shows the message, takes the next line (a "'" line runs a transparent command first) and echoes it. Nothing = cancelled.</summary>
        Friend Shared Function Ask(message As String) As String
            Dim s As HostSession = sCurrent
            If s Is Nothing Then Return Nothing
            Dim msg As String = If(message, "").TrimStart(vbCr(0), vbLf(0))
            Do
                s.WritePrompt(msg)
                Dim l As String = s.NextLine()
                If l Is Nothing OrElse l.Trim().ToUpperInvariant() = "ESC" Then
                    s.WriteOut(If(l Is Nothing, "", l) & vbLf & "*Cancel*" & vbLf)
                    s.pCancelled = True
                    Return Nothing
                End If
                s.Echo(l)
                ' Any registered command runs here when its name comes after "'", whatever its
                ' flags. AutoCAD only lets commands flagged Transparent run inside another command
                ' and refuses the rest.
                If l.StartsWith("'") AndAlso l.Trim().Length > 1 Then
                    s.RunCommandLine(l)
                    Continue Do
                End If
                Return l
            Loop
        End Function

        Private Shared sNoDisplay As Boolean

        ''' <summary>Lets the windows process their pending messages (nothing without a display).</summary>
        Friend Shared Sub PumpEvents()
            If sNoDisplay Then Return
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As TypeInitializationException
                sNoDisplay = True
            End Try
        End Sub

        Friend Shared ReadOnly Property AtLineStart As Boolean
            Get
                Return sCurrent Is Nothing OrElse sCurrent.pAtLineStart
            End Get
        End Property

        Private Function EndsWithCommandPrompt() As Boolean
            Const cp As String = "Command: "
            Return pOutput.Length >= cp.Length AndAlso pOutput.ToString(pOutput.Length - cp.Length, cp.Length) = cp
        End Function

        Private Sub WritePrompt(msg As String)
            If Not pAtLineStart Then WriteOut(vbLf)
            WriteOut(msg)
        End Sub

        Private Sub Echo(answer As String)
            pOutput.Append(answer).Append(vbLf)
            If pEcho Then Console.Out.Write(answer & vbLf)
            pAtLineStart = True
        End Sub

        ''' <summary>Writes to the command line (and Console.Out).</summary>
        Friend Shared Sub WriteOut(text As String)
            If String.IsNullOrEmpty(text) Then Return
            Dim s As HostSession = sCurrent
            If s Is Nothing Then
                Console.Out.Write(text)
                Return
            End If
            s.pOutput.Append(text)
            Console.Out.Write(text)
            Console.Out.Flush()
            s.pAtLineStart = text.EndsWith(vbLf) OrElse text.EndsWith(vbCr)
        End Sub
#End Region
    End Class

End Namespace
