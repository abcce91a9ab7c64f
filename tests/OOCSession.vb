Imports System.IO
Imports System.Reflection
Imports AcadHost
Imports TORTERIO.OOC.OOCAcad

''' <summary>
''' Brings up the host session behind the licence check, as the tests and tries do: the host with one drawing,
''' the sample databases made from the shipped SQL, then the steps that Initialize runs after the check.
''' One session serves the whole test run (the plug-in keeps its palette and configuration in shared fields).
''' </summary>
Public Module OOCSession
    Private pHost As HostSession

    Public ReadOnly Property RepoRoot As String = FindRepoRoot()
    Public ReadOnly Property AppsPath As String = Path.Combine(Path.GetTempPath(), "ooc-tests-" & Process.GetCurrentProcess().Id.ToString())

    Public Function Start() As HostSession
        If pHost IsNot Nothing Then Return pHost
        pHost = HostSession.Start()
        TORTERIO.OOC.My.Settings.Reset() ' no settings saved by an earlier run
        Dim dbDir = Path.Combine(AppsPath, "TORTERIOOoC", "ConfigDB")
        Directory.CreateDirectory(dbDir)
        Directory.CreateDirectory(Path.Combine(AppsPath, "TORTERIOOoC", "AcadSupport"))
        ' The symbol drawings the jobs insert (found through the support path).
        For Each dwg In Directory.GetFiles(Path.Combine(RepoRoot, "src", "AcadSupport"), "*.dwg")
            File.Copy(dwg, Path.Combine(AppsPath, "TORTERIOOoC", "AcadSupport", Path.GetFileName(dwg)), True)
        Next
        For Each sqlFile In Directory.GetFiles(Path.Combine(RepoRoot, "src", "ConfigDB"), "*.sql")
            MakeDatabase(sqlFile, Path.Combine(dbDir, Path.GetFileNameWithoutExtension(sqlFile) & ".sqlite"))
        Next
        pHost.RegisterCommands(GetType(OOC_UiMain).Assembly)
        ' The steps of OOCInitialize.Initialize after the licence check.
        Assert.True(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcConnect())
        GetType(OOC_UiMain).GetField("pAcadProfileName", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadProfileName())
        TORTERIO.OOC.My.Settings.TORTERIOAcadAppsPath = AppsPath & "\"
        InitializeValues()
        Return pHost
    End Function

    ''' <summary>The InitializeValues steps of OOCInitialize.Initialize (after the connection), then the palette loaded.</summary>
    Public Sub InitializeValues()
        OOC_UiMain.OOCInitialize.InitializeValues_SupportPath(AppsPath)
        OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
        OOC_UiMain.OOCInitialize.InitializeValues_UserInterface()
        OOC_UiMain.OOCInitialize.InitializeValues_ConfigData(False)
        OOC_UiMain.OOCInitialize.InitializeValues_KernelConn()
        OOC_UiMain.OOCCommands.OOCLoad()
        Application.DoEvents()
    End Sub

    ''' <summary>Types lines on the host's command line and returns what it wrote meanwhile.</summary>
    Public Function Run(ParamArray lines() As String) As String
        Return Start().RunLines(lines)
    End Function

    ''' <summary>Lines typed ahead: the prompts of the next command (also one a palette click starts) take them.</summary>
    Public Sub TypeAhead(ParamArray lines() As String)
        Start().TypeAhead(lines)
    End Sub

    ''' <summary>Types ahead the answers, runs the action (a palette click, a drop...) and the prompts it starts; returns the command-line output meanwhile.</summary>
    Public Function Act(action As Action, ParamArray answers() As String) As String
        Dim out = AcadHost.HostSession.Current.Output
        Dim startLen = out.Length
        TypeAhead(answers)
        action()
        Run()
        Return out.ToString(startLen, out.Length - startLen)
    End Function

    ''' <summary>Handles of the entities the host commands reported as created.</summary>
    Public Function Created(output As String) As String()
        Return Text.RegularExpressions.Regex.Matches(output, "(\w+) ([0-9A-F]+) created\.").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(2).Value).ToArray()
    End Function

    ''' <summary>An open polyline typed with the host's PLINE; returns its handle.</summary>
    Public Function Pline(ParamArray pts() As String) As String
        Dim lines As New List(Of String) From {"PLINE"}
        lines.AddRange(pts)
        lines.Add("")
        Return Created(Run(lines.ToArray())).Single()
    End Function

    ''' <summary>The model-space entities of the current drawing of type T.</summary>
    Public Function ModelSpace(Of T As Autodesk.AutoCAD.DatabaseServices.Entity)() As List(Of T)
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Dim res As New List(Of T)
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTable)
            Dim ms = CType(tr.GetObject(bt(Autodesk.AutoCAD.DatabaseServices.BlockTableRecord.ModelSpace), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
            For Each id As Autodesk.AutoCAD.DatabaseServices.ObjectId In ms
                Dim e = TryCast(tr.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), T)
                If e IsNot Nothing Then res.Add(e)
            Next
            tr.Commit()
        End Using
        Return res
    End Function

    ''' <summary>Sets a value in a property grid as a user typing it in (the grid raises PropertyValueChanged).</summary>
    Public Sub SetGridValue(pg As PropertyGrid, name As String, value As Object)
        Dim root As GridItem = pg.SelectedGridItem
        While root IsNot Nothing AndAlso root.Parent IsNot Nothing
            root = root.Parent
        End While
        Dim items As New List(Of GridItem)
        Dim walk As Action(Of GridItem) = Nothing
        walk = Sub(g)
                   items.Add(g)
                   For Each c As GridItem In g.GridItems
                       walk(c)
                   Next
               End Sub
        walk(root)
        Dim item = items.First(Function(g) g.PropertyDescriptor IsNot Nothing AndAlso g.PropertyDescriptor.Name = name)
        Dim err As String = Nothing
        Dim args As Object() = {value, err}
        item.GetType().GetMethod("SetValue", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(item, args)
        Assert.Null(args(1))
    End Sub

    ''' <summary>The kernel objects of a theme, in the given drawing's kernel connection (the current drawing's by default).</summary>
    Public Function KernelGeoms(themeID As Integer, Optional k As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc = Nothing) As List(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)
        If k Is Nothing Then k = OOC_UiMain.KernelConnApp.KernelConnDocActive
        Return k.OOCKernel.Themes.Cast(Of TORTERIO.OOC.OOCKernel.cOOCTheme)().Where(Function(th) th.ID = themeID).SelectMany(Function(th) th.GeomObjects.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase)()).ToList()
    End Function

    ''' <summary>Handles of the model-space entities on the layer.</summary>
    Public Function OnLayer(layer As String) As String()
        Return ModelSpace(Of Autodesk.AutoCAD.DatabaseServices.Entity)().Where(Function(e) e.Layer = layer).Select(Function(e) e.Handle.ToString()).ToArray()
    End Function

    ''' <summary>The node of the OOC object with the ID among the tree nodes and all their children; Nothing if there is none.</summary>
    Public Function ObjectTreeNode(nodes As TreeNodeCollection, id As Integer) As TreeNode
        For Each n As TreeNode In nodes
            Dim o = TryCast(n.Tag, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
            If o IsNot Nothing AndAlso o.ID = id Then Return n
            Dim r = ObjectTreeNode(n.Nodes, id)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function

    ''' <summary>The user clicks the palette tab that holds the control (another job may have left another tab in front).</summary>
    Public Sub ShowTab(c As Control)
        Do Until c Is Nothing OrElse TypeOf c Is TabPage
            c = c.Parent
        Loop
        If c IsNot Nothing Then CType(c.Parent, TabControl).SelectedTab = CType(c, TabPage)
    End Sub

    ''' <summary>Starts a new drawing (host command NEW), which becomes the current one with its own kernel connection.</summary>
    Public Function NewDrawing() As Autodesk.AutoCAD.ApplicationServices.Document
        Run("NEW")
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
    End Function

    ''' <summary>Saves the current drawing as fileName in the apps folder (an earlier file replaced) and starts a new drawing; returns the saved file's path.</summary>
    Public Function SaveAndStartNew(fileName As String) As String
        Dim saved = Path.Combine(AppsPath, fileName)
        If File.Exists(saved) Then File.Delete(saved)
        Run("SAVEAS", saved)
        NewDrawing()
        Return saved
    End Function

    ''' <summary>
    ''' Answers the next modal dialog of type T as a user would: while ShowDialog runs its message loop, a timer finds
    ''' the open form and hands it to the action (which fills it and sets DialogResult or clicks a button).
    ''' </summary>
    Public Sub AnswerDialog(Of T As Form)(action As Action(Of T))
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible AndAlso x.Modal)
                                If f Is Nothing Then Return
                                tm.Stop()
                                tm.Dispose()
                                action(f)
                            End Sub
        tm.Start()
    End Sub

    Private Sub MakeDatabase(sqlFile As String, dbFile As String)
        If File.Exists(dbFile) Then File.Delete(dbFile)
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & dbFile & ";Version=3;")
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = File.ReadAllText(sqlFile)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function FindRepoRoot() As String
        Dim d = New DirectoryInfo(Path.GetDirectoryName(GetType(OOCSession).Assembly.Location))
        While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "TORTERIOOOC.slnx"))
            d = d.Parent
        End While
        Return d.FullName
    End Function
End Module
