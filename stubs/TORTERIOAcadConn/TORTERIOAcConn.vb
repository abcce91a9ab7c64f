' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: connection to the CAD application (TORTERIOAcConn). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcConn

        Private pConnected As Boolean = False

        ''' <summary>Checks that the host application and its document manager are reachable.</summary>
        Public Function AcConnect() As Boolean
            Try
                pConnected = AcApp.DocumentManager IsNot Nothing
            Catch ex As System.Exception
                pConnected = False
            End Try
            Return pConnected
        End Function

        Public Sub AcDisConnect()
            pConnected = False
        End Sub

        Public ReadOnly Property AcadDocCOLL As DocumentCollection
            Get
                Return AcApp.DocumentManager
            End Get
        End Property

        Public ReadOnly Property AcadDocument_Current As Document
            Get
                Dim dm As DocumentCollection = AcApp.DocumentManager
                If dm Is Nothing Then Return Nothing
                Return dm.MdiActiveDocument
            End Get
        End Property

        Public ReadOnly Property AcadDocDatabase_Current As Database
            Get
                Dim doc As Document = AcadDocument_Current
                If doc Is Nothing Then Return Nothing
                Return doc.Database
            End Get
        End Property

        Public ReadOnly Property AcadAppCOM As Autodesk.AutoCAD.Interop.AcadApplication
            Get
                Return CType(AcApp.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication)
            End Get
        End Property

        Public ReadOnly Property AcadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument
            Get
                Return AcadVersionSpecific.getAcadDocCOM(AcadDocument_Current, False)
            End Get
        End Property

        ''' <summary>Main version of the host as text, e.g. "18" for "18.2.51.0".</summary>
        Public Function AcadApp_VersionMain() As String
            Return AcApp.Version.Major.ToString
        End Function

        ''' <summary>Version as number major.minor, e.g. 18.2.</summary>
        Public Function AcadApp_VersionDouble() As Double
            Dim v As Version = AcApp.Version
            Return Double.Parse(v.Major.ToString & "." & Math.Max(v.Minor, 0).ToString, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Name of the current profile (system variable CPROFILE).</summary>
        Public Function AcadProfileName() As String
            Dim v As Object = AcApp.GetSystemVariable("CPROFILE")
            If v Is Nothing Then Return ""
            Return v.ToString
        End Function

        ''' <summary>Writes a message to the command line of the current document.</summary>
        ''' <param name="NewLine">ends the message with a line break</param>
        ''' <param name="UpdateScreen">lets the editor refresh the screen after writing</param>
        ''' <param name="DoEvents">processes pending window messages so the text shows at once</param>
        ''' <param name="OverwriteLine">starts with a carriage return so the message replaces the current line (progress counters)</param>
        Public Sub AcSendMessage(ByVal Msg As String,
                                 Optional ByVal NewLine As Boolean = True,
                                 Optional ByVal UpdateScreen As Boolean = False,
                                 Optional ByVal DoEvents As Boolean = False,
                                 Optional ByVal OverwriteLine As Boolean = False)
            Dim doc As Document = AcadDocument_Current
            Dim txt As String = If(Msg, "")
            If OverwriteLine AndAlso Not txt.StartsWith(vbCr) Then txt = vbCr & txt
            If NewLine Then txt = txt & vbLf
            If doc IsNot Nothing AndAlso doc.Editor IsNot Nothing Then
                doc.Editor.WriteMessage(txt)
                If UpdateScreen Then doc.Editor.UpdateScreen()
            Else
                Console.Write(txt)
            End If
            If DoEvents Then System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>Shows the command prompt again after messages were written.</summary>
        Public Sub AcSendCommandPrompt()
            Dim doc As Document = AcadDocument_Current
            If doc IsNot Nothing Then doc.Editor.PostCommandPrompt()
        End Sub

        ''' <summary>Gives the keyboard focus back to the drawing window.</summary>
        Public Sub AcSetFocus()
            Dim doc As Document = AcadDocument_Current
            If doc IsNot Nothing AndAlso doc.Window IsNot Nothing Then
                doc.Window.Focus()
            ElseIf AcApp.MainWindow IsNot Nothing Then
                AcApp.MainWindow.Focus()
            End If
        End Sub

        ''' <summary>
        ''' Queues a command string on the command line of the current document. A call of a LISP function defined through
        ''' TORTERIOAcadLisp.LispEval (e.g. "(OOCTemp)") is evaluated by that evaluator, as the host has no LISP.
        ''' </summary>
        Public Sub AcSendCommand(ByVal CommandString As String)
            Dim doc As Document = AcadDocument_Current
            If doc Is Nothing Then Return
            If TORTERIOAcadLisp.isDefinedCall(CommandString) Then
                TORTERIOAcadLisp.LispEval(AcadAppCOM, CommandString.Trim, "LISP")
                Return
            End If
            doc.SendStringToExecute(CommandString, True, False, False)
        End Sub

        ''' <summary>Takes a palette set out of its dock and shows it floating.</summary>
        Public Sub PaletteSetUnDock(ByRef PalSet As Autodesk.AutoCAD.Windows.PaletteSet)
            If PalSet Is Nothing Then Return
            If PalSet.Dock <> Autodesk.AutoCAD.Windows.DockSides.None Then
                PalSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
            End If
            If Not PalSet.Visible Then PalSet.Visible = True
        End Sub

        ''' <summary>Converts a screen position (pixels, e.g. of a drop) into world coordinates of the current view.</summary>
        Public Function getWorldCoordsFromScreenCoords(ByVal ScreenX As Integer, ByVal ScreenY As Integer) As Point3d
            Dim doc As Document = AcadDocument_Current
            Return doc.Editor.PointToWorld(New System.Drawing.Point(ScreenX, ScreenY), 0)
        End Function

        ''' <summary>True when the process runs with 32-bit pointers.</summary>
        Public Function running32BIT(Optional ByVal ShowMessage As Boolean = False) As Boolean
            Dim is32 As Boolean = (IntPtr.Size = 4)
            If ShowMessage Then AcSendMessage(If(is32, "32-bit process", "64-bit process"), True)
            Return is32
        End Function

    End Module

End Namespace
