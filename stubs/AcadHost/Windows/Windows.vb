' Stand-in for the CAD host (AutoCAD .NET API): Autodesk.AutoCAD.Windows (windows, palette set, drop target, file dialog). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices

Namespace Autodesk.AutoCAD.Windows

    ''' <summary>A host window: the application main window or a drawing window.</summary>
    Partial Public Class Window
        Private ReadOnly pDoc As Document
        Private pLocation As Drawing.Point
        Private pSize As Drawing.Size

        ''' <summary>Main window at (100,50), 1200x800 pixels.</summary>
        Friend Sub New()
            ' The position and size are fixed here, while the host reports where its main window
            ' really is and how large it is.
            pLocation = New Drawing.Point(100, 50)
            pSize = New Drawing.Size(1200, 800)
        End Sub

        ''' <summary>Drawing window inside the main window, below the ribbon and above the command line.</summary>
        Friend Sub New(doc As Document)
            pDoc = doc
            pLocation = New Drawing.Point(110, 200)
            pSize = New Drawing.Size(1180, 500)
        End Sub

        Public ReadOnly Property Handle As IntPtr
            Get
                ' Always zero in this stub, unlike the host, where Handle gives the native window
                ' handle.
                Return IntPtr.Zero
            End Get
        End Property

        ''' <summary>The main window is always shown; a drawing window while its document is open.</summary>
        Public ReadOnly Property Visible As Boolean
            Get
                Return pDoc Is Nothing OrElse (Core.Application.DocumentManager IsNot Nothing AndAlso Core.Application.DocumentManager.Cast(Of Document).Contains(pDoc))
            End Get
        End Property

        Public Property Location As Drawing.Point
            Get
                Return pLocation
            End Get
            Set(value As Drawing.Point)
                pLocation = value
            End Set
        End Property

        Public Property Size As Drawing.Size
            Get
                Return pSize
            End Get
            Set(value As Drawing.Size)
                pSize = value
            End Set
        End Property

        Friend Shared pFocused As Window

        ''' <summary>Gives this window the keyboard focus.</summary>
        Public Sub Focus()
            ' Only remembers the window in a shared field, and unlike the host no native keyboard
            ' focus is moved.
            pFocused = Me
        End Sub

    End Class

    <Flags>
    Public Enum DockSides
        None = 0
        Top = 4096
        Left = 8192
        Right = 16384
        Bottom = 32768
    End Enum

    <Flags>
    Public Enum PaletteSetStyles
        ShowPropertiesMenu = 2
        ShowAutoHideButton = 4
        ShowCloseButton = 8
        NameEditable = 16
        ShowTabForSingle = 64
        UsePaletteNameAsTitleForSingle = 128
    End Enum

    ''' <summary>One palette (tab) of a palette set.</summary>
    Public Class Palette
        Public ReadOnly Property Name As String
        Public ReadOnly Property PaletteSet As PaletteSet
        Friend Sub New(name As String, owner As PaletteSet)
            Me.Name = name
            PaletteSet = owner
        End Sub
    End Class

    ''' <summary>A palette set: a tool window whose palettes are the pages of a tab control.</summary>
    Partial Public Class PaletteSet
        Inherits Form

        Private ReadOnly pTabs As New TabControl With {.Dock = DockStyle.Fill}
        Private pDock As DockSides = DockSides.None
        Private pStyle As PaletteSetStyles = PaletteSetStyles.ShowCloseButton Or PaletteSetStyles.ShowAutoHideButton Or PaletteSetStyles.ShowPropertiesMenu

        Public ReadOnly Property Id As Guid

        Public Sub New(name As String)
            Me.New(name, Guid.Empty)
        End Sub

        Public Sub New(name As String, toolId As Guid)
            Text = name
            Me.Name = name
            Id = toolId
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Location = New Drawing.Point(120, 120)
            Size = New Drawing.Size(320, 600)
            Controls.Add(pTabs)
        End Sub

        ''' <summary>Adds a palette: a tab page holding the control.</summary>
        Public Function Add(name As String, control As Control) As Palette
            Dim page As New TabPage(name)
            control.Dock = DockStyle.Fill
            page.Controls.Add(control)
            pTabs.TabPages.Add(page)
            Return New Palette(name, Me)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pTabs.TabPages.Count
            End Get
        End Property

        Public Overloads Sub Activate(index As Integer)
            pTabs.SelectedIndex = index
            If KeepFocus AndAlso Visible Then MyBase.Activate()
        End Sub

        Public Sub Remove(index As Integer)
            pTabs.TabPages.RemoveAt(index)
        End Sub

        ''' <summary>The side the set is docked to (None: floating).</summary>
        Public Shadows Property Dock As DockSides
            Get
                Return pDock
            End Get
            Set(value As DockSides)
                If value <> DockSides.None AndAlso (DockEnabled And value) = 0 Then Return
                pDock = value
                Dim main As Window = Core.Application.MainWindow
                If main IsNot Nothing AndAlso value <> DockSides.None Then
                    ' Docking here only moves the form to the main window's edge and keeps its
                    ' size, while the host attaches the set to its frame.
                    Select Case value
                        Case DockSides.Left : Location = main.Location
                        Case DockSides.Right : Location = New Drawing.Point(main.Location.X + main.Size.Width - Width, main.Location.Y)
                        Case DockSides.Top : Location = main.Location
                        Case DockSides.Bottom : Location = New Drawing.Point(main.Location.X, main.Location.Y + main.Size.Height - Height)
                    End Select
                End If
            End Set
        End Property

        Public Property DockEnabled As DockSides = DockSides.Left Or DockSides.Right Or DockSides.Top Or DockSides.Bottom

        Public Property Style As PaletteSetStyles
            Get
                Return pStyle
            End Get
            Set(value As PaletteSetStyles)
                pStyle = value
                ' Only ShowCloseButton changes the form, and the other styles are stored without
                ' effect, unlike the host.
                ControlBox = (value And PaletteSetStyles.ShowCloseButton) <> 0
            End Set
        End Property

        Public Property KeepFocus As Boolean
    End Class

    ''' <summary>Receiver of drag-and-drop into the drawing (Application.DoDragDrop).</summary>
    Public MustInherit Class DropTarget
        Public MustOverride Sub OnDrop(e As DragEventArgs)
    End Class

    ''' <summary>The host's file dialog. With FILEDIA = 0 the file name is asked on the command line.</summary>
    Partial Public Class OpenFileDialog
        <Flags>
        Public Enum OpenFileDialogFlags
            None = 0
            DefaultIsFolder = 8
            ForceDefaultFolder = 16
            AllowAnyExtension = 4
            SearchPath = 128
            AllowMultiple = 32
            NoUrls = 1024
            NoFtpSites = 4096
        End Enum

        Private ReadOnly pTitle As String
        Private ReadOnly pDefaultName As String
        Private ReadOnly pExtension As String
        Private ReadOnly pFlags As OpenFileDialogFlags

        ''' <summary>
        ''' The dialogName argument is not kept here, while the host uses it as the name under which
        ''' the dialog's settings are stored.
        ''' </summary>
        Public Sub New(title As String, defaultName As String, extension As String, dialogName As String, flags As OpenFileDialogFlags)
            pTitle = title
            pDefaultName = defaultName
            pExtension = extension
            pFlags = flags
        End Sub

        Public ReadOnly Property Filename As String

        Public Function ShowDialog() As DialogResult
            If CInt(Core.Application.GetSystemVariable("FILEDIA")) = 0 Then
                Dim ed = Core.Application.DocumentManager.MdiActiveDocument.Editor
                Dim r = ed.GetString(New Autodesk.AutoCAD.EditorInput.PromptStringOptions(pTitle & " <" & If(pDefaultName, "") & ">: ") With {.AllowSpaces = True})
                If r.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then Return DialogResult.Cancel
                _Filename = If(r.StringResult.Length = 0, pDefaultName, r.StringResult)
                If Not String.IsNullOrEmpty(pExtension) AndAlso IO.Path.GetExtension(_Filename) = "" Then _Filename &= "." & pExtension.Split(";"c)(0)
                Return If(String.IsNullOrEmpty(_Filename), DialogResult.Cancel, DialogResult.OK)
            End If
            Using dlg As New System.Windows.Forms.OpenFileDialog()
                dlg.Title = pTitle
                ' Of the flags, only AllowMultiple and AllowAnyExtension are acted on here, while
                ' the host also honours the others, such as DefaultIsFolder and
                ' ForceDefaultFolder.
                dlg.Multiselect = (pFlags And OpenFileDialogFlags.AllowMultiple) <> 0
                Dim exts() As String = If(pExtension, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim filt As String = String.Join("|", exts.Select(Function(x) x.ToUpperInvariant() & " (*." & x & ")|*." & x))
                If (pFlags And OpenFileDialogFlags.AllowAnyExtension) <> 0 OrElse filt.Length = 0 Then filt &= If(filt.Length > 0, "|", "") & "*.*|*.*"
                dlg.Filter = filt
                If Not String.IsNullOrEmpty(pDefaultName) Then
                    Dim dir As String = If(IO.Directory.Exists(pDefaultName), pDefaultName, IO.Path.GetDirectoryName(pDefaultName))
                    If Not String.IsNullOrEmpty(dir) AndAlso IO.Directory.Exists(dir) Then dlg.InitialDirectory = dir
                    If Not IO.Directory.Exists(pDefaultName) Then dlg.FileName = IO.Path.GetFileName(pDefaultName)
                End If
                Dim res As DialogResult = dlg.ShowDialog()
                If res = DialogResult.OK Then _Filename = dlg.FileName
                Return res
            End Using
        End Function
    End Class

End Namespace
