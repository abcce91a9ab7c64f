' Holds the add-in's shared state (palette set, tab controls, kernel connection, config data and
' load flags) and the extension class that AutoCAD calls on load and unload. Initialize checks
' registration, connects and sets paths, then picks the config database from the profile name. It
' goes on to build the palette, load the config data and the kernel connection, and finally calls
' OOCLoad, running each step only while no error has been added. A config-data error is tolerated,
' and the palette then opens with only the settings tab. myFinalize releases everything and clears
' the fields, so a later start rebuilds them.
Imports Autodesk.AutoCAD.Runtime

Namespace OOCAcad
    Partial Public Class OOC_UiMain

        Private Const AutoLoad As Boolean = True

#Region "Declarations"
        ''' <summary>
        ''' Tab captions of the palette set, added in the order main UI, drawing settings, program
        ''' settings, the UCOracle tab when present, and DevEnv.
        ''' </summary>
        Public Const PalName_OOCMainUI As String = "OOC-Hauptmenü"
        Public Const PalName_OOCDwgProps As String = "OOC-DwgEinstellungen"
        Public Const PalName_OOCAppProps As String = "OOC-ProgEinstellungen"
        Public Const PalName_OOCOracle As String = "OOC-Spatial"
        Public Const PalName_OOCDevEnv As String = "OOC-DevEnv"

        ''' <summary>
        ''' Created once by InitializeValues_UserInterface and cleared by myFinalize; OOCLoad relies
        ''' on its tab order when removing tabs after a config error.
        ''' </summary>
        Private Shared pOOCPalette As Autodesk.AutoCAD.Windows.PaletteSet
        Private Shared pOOCMainUI As UC_OOCMainUI
        Private Shared pOOCDrawingProperties As UC_OOCDrawing
        Private Shared pOOCProperties As UC_OOCProperties
        ''' <summary>
        ''' InitializeValues_UserInterface always creates this control, and OOCLoad calls
        ''' setConfigData only while it exists.
        ''' </summary>
        Friend Shared pOOCOracle As UCOracle ' Oracle Spatial / NAKIS
        Private Shared pOOCDevEnv As UC_OOCDevEnv

        ''' <summary>
        ''' WithEvents allows Handles clauses for events of the kernel application connection.
        ''' </summary>
        Friend Shared WithEvents pKernelConnApp As OOCKernelConnApp
        Private Shared pOOCConfigData As TORTERIO.OOC.OOCConfig.OOCConfigData

        ''' <summary>
        ''' Starts True so Initialize runs the registration check; afterwards it holds the result,
        ''' which OOCLoad checks first.
        ''' </summary>
        Private Shared isRegistered As Boolean = True ' for Registration-Process

        Private Shared pAcadProfileName As String = ""

        ''' <summary>
        ''' Stays True until the first OOCLoad has run.
        ''' </summary>
        Private Shared firstLoadActive As Boolean = True
        ''' <summary>
        ''' Set by Initialize when loading the config data added an error. It keeps Initialize from
        ''' tearing down and makes OOCLoad reduce the palette to the settings tab.
        ''' </summary>
        Private Shared pConfigDataLoadError As Boolean = False
#End Region

#Region "Properties"
        Public Shared ReadOnly Property OOCDrawingProperties() As UC_OOCDrawing
            Get
                Return pOOCDrawingProperties
            End Get
        End Property
        Public Shared ReadOnly Property OOCMainUI() As UC_OOCMainUI
            Get
                Return pOOCMainUI
            End Get
        End Property
        Public Shared ReadOnly Property OOCDevEnvUI() As UC_OOCDevEnv
            Get
                Return pOOCDevEnv
            End Get
        End Property
        ''' <summary>
        ''' The only property with a setter; assigning replaces the shared connection without
        ''' finalising the previous one.
        ''' </summary>
        Public Shared Property KernelConnApp() As OOCKernelConnApp
            Get
                Return pKernelConnApp
            End Get
            Set(ByVal value As OOCKernelConnApp)
                pKernelConnApp = value
            End Set
        End Property
        Public Shared ReadOnly Property OOCConfigData() As TORTERIO.OOC.OOCConfig.OOCConfigData
            Get
                Return pOOCConfigData
            End Get
        End Property

#End Region

#Region "Classes"

        ''' <summary>
        ''' AutoCAD creates this class on load, calls Initialize, and calls Terminate on unload. Its
        ''' shared helpers are also called by the commands.
        ''' </summary>
        Public Class OOCInitialize
            Implements IExtensionApplication

            ''' <summary>
            ''' Runs the load sequence: registration check, AutoCAD connection, support path, config
            ''' database choice, user interface, config data, kernel connection, OOCLoad. From the
            ''' config database choice on, each step runs only while no error was added since the
            ''' start. A config-data error still lets OOCLoad run and keeps the add-in loaded. Other
            ''' errors are shown and Terminate releases everything, while a failed registration
            ''' throws so that loading fails.
            ''' </summary>
            Public Sub Initialize() Implements IExtensionApplication.Initialize

                ' Snapshot of the message counter. Every later
                ' MessagesErrOccured(TORTERIOLastError) looks only at messages added after this
                ' point, so messages left by other modules do not block loading.
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                'irgendwo muss das TORTERIO.MessageHandling zugewiesen werden
                ' hier einmal zentral - andernfalls kommt keine Info bei OOC-Befehlsaufruf
#Region "Code zum Registrieren"
                ' The build date for the registration check is this assembly file's last write
                ' time, formatted yyyyMMdd.
                Dim MyFi As New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

                Dim pStrAPPName As String = "OoC"
                Dim pStrAPPVers As String = "5001"
                Dim pStrAPPMajorVers As String = My.Application.Info.Version.Major.ToString
                Dim pStrAPPBuildDate As String = MyFi.LastWriteTime.ToString("yyyyMMdd")
                ' The product name from the AutoCAD machine registry key and the application
                ' version, joined by "$$", identify the host for the registration check.
                Dim pStrAcadKey As String = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
                Dim pStrProdName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & pStrAcadKey, "ProductName", "").ToString
                Dim pStrAcadVersName As String = pStrProdName & "$$" & Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.ToString

                If isRegistered Then
                    ' A computer name matching the Like pattern counts as registered without
                    ' calling the registration check.
                    isRegistered = My.Computer.Name.ToUpper Like "TORTERIO_??_DEVPC*" OrElse
                                        TORTERIO.RegUpdate.Registration.Registration.TORTERIO_isregistered(pStrAPPName, pStrAPPVers, pStrAPPMajorVers, pStrAPPBuildDate, False, True, pStrAcadVersName, False)
                End If

#End Region
                'Registrierung durchgelaufen
                If isRegistered Then
                    If TORTERIOAcadConn.TORTERIOAcConn.AcConnect() Then  'Connection zur Acad-Kernanwendung herstellen (Applikationsebene)

                        pAcadProfileName = TORTERIOAcadConn.TORTERIOAcConn.AcadProfileName()
                        Dim MyPath1 As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                        ' Three cuts at the last backslash remove the file name and two folders.
                        ' "C:\Apps\TORTERIOOoC\bin\OOC.dll" gives "C:\Apps\TORTERIOOoC\bin", then
                        ' "C:\Apps\TORTERIOOoC", then "C:\Apps".
                        Dim MyPath2 As String = Left(MyPath1, MyPath1.LastIndexOf("\"))
                        Dim MyPath3 As String = Left(MyPath2, MyPath2.LastIndexOf("\"))
                        Dim MyPath4 As String = Left(MyPath3, MyPath3.LastIndexOf("\"))
                        ' Must be set before InitializeValues_getConfigNameFromProfile, which
                        ' substitutes this value for the "<TORTERIOAcadAppsPath>" placeholder in
                        ' the database settings.
                        My.Settings.TORTERIOAcadAppsPath = MyPath4 & "\"
                        ' With the example above, this adds C:\Apps\TORTERIOOoC\AcadSupport to the
                        ' AutoCAD support path. The step runs regardless of earlier messages.
                        InitializeValues_SupportPath(MyPath4)

                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Loading OOC-Modules:", True)
                        End If

                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                            InitializeValues_getConfigNameFromProfile()
                        End If

                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                            InitializeValues_UserInterface() ' zuerst die UI (aus Konfigurationsiformkation des Profiles den Pfad der Config_Acces.DB ermitteln,)
                        End If

                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                            InitializeValues_ConfigData(False) 'dann die ersten Config-Daten gleich beim Initialisieren einlesen
                            ' A config-data error is recorded instead of aborting; the kernel
                            ' connection is then skipped, but OOCLoad still runs.
                            If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                                pConfigDataLoadError = True
                            End If
                        End If

                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                            InitializeValues_KernelConn()
                        End If

                        ' OOCLoad runs on success or after a config-data error, and in the latter
                        ' case reduces the palette to the settings tab.
                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) OrElse pConfigDataLoadError Then
                            OOCCommands.OOCLoad()
                        End If

                    Else
                        'Something went wrong
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not initialize OOC (TORTERIOAcConn)")
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Registrierung der OoC-Lizenz" & vbNewLine &
                                                          "Bitte kontaktieren Sie den Support (hotline@support.example)")
                    isRegistered = False
                End If
                ' Messages added since the start are shown. Unless the error came from the config
                ' data, Terminate releases everything loaded so far.
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                    If Not pConfigDataLoadError Then
                        Terminate()
                    End If
                End If

                ' A failed registration finalises and throws, so AutoCAD reports the load as
                ' failed.
                If Not isRegistered Then
                    myFinalize()
                    Throw New System.Exception("Fehler beim Registrieren von OoC")

                End If

            End Sub

            ''' <summary>
            ''' Unload releases everything through myFinalize, the same as the OOCUnLoad command.
            ''' </summary>
            Public Sub Terminate() Implements IExtensionApplication.Terminate
                myFinalize()
            End Sub

            ''' <summary>
            ''' Adds the support folder to the AutoCAD search path only if the folder exists and is
            ''' not already listed. Semicolons are put around both sides and case is ignored, so
            ''' only a whole entry counts: an entry "C:\Apps\TORTERIOOoC\AcadSupportX" does not hide
            ''' a missing "C:\Apps\TORTERIOOoC\AcadSupport". Errors from the COM preferences are
            ''' ignored.
            ''' </summary>
            Public Shared Sub InitializeValues_SupportPath(TORTERIOAcadAppsPath As String)
                'falls noch nicht eingetragen - Suchpfad für ACAD eintragen
                Dim pSupportPath = My.Computer.FileSystem.CombinePath(TORTERIOAcadAppsPath, "TORTERIOOoC\AcadSupport")
                If My.Computer.FileSystem.DirectoryExists(pSupportPath) Then
                    Try
                        Dim myAcadApp As Autodesk.AutoCAD.Interop.AcadApplication = DirectCast(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication)
                        ' Get the current support file search path
                        Dim curPath As String = DirectCast(myAcadApp.Preferences, Autodesk.AutoCAD.Interop.IAcadPreferences).Files.SupportPath
                        ' Check to see if our path is already in there
                        If Not ((";" & curPath.ToUpper & ";").Contains(";" & pSupportPath.ToUpper & ";")) Then
                            ' If not, let's add it
                            Dim newPath As String = curPath & ";" & pSupportPath
                            ' The new folder is appended at the end, after the existing entries.
                            DirectCast(myAcadApp.Preferences, Autodesk.AutoCAD.Interop.IAcadPreferences).Files.SupportPath = newPath
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End Sub
            ''' <summary>
            ''' Chooses the config database from the AutoCAD profile name. ".MDB" or ".SQLITE" is
            ''' cut from the upper-cased name, and ".SQLITE" also selects .sqlite files. Among the
            ''' files in the configured path's folder, the meta database is skipped, the first other
            ''' file becomes the fallback, and the first whose name ends the profile name becomes
            ''' the setting. With profile "KANAL_PLANUNG.SQLITE" and files META (the meta database),
            ''' PLANUNG and STRASSE, PLANUNG.sqlite is chosen. All errors are swallowed.
            ''' </summary>
            Public Shared Sub InitializeValues_getConfigNameFromProfile()
                Try
                    Dim pDefaultDB As String = ""
                    Dim pOK As Boolean = True
                    Dim pProfileDB As String = ""
                    Dim pDBPath As String = ""
                    Dim pDBParentPath As String = ""
                    Dim pIs64Bit As Boolean = False

                    ' An empty profile name skips everything; pDefaultDB then stays empty, so the
                    ' final check changes nothing.
                    pOK = (pAcadProfileName IsNot Nothing AndAlso pAcadProfileName.Trim.Length > 0)
                    If pOK Then pProfileDB = pAcadProfileName.Trim.ToUpper
                    If pOK AndAlso pProfileDB.EndsWith(".MDB") Then
                        pProfileDB = Left(pProfileDB, pProfileDB.Length - 4).Trim
                    End If
                    If pOK AndAlso pProfileDB.EndsWith(".SQLITE") Then
                        pProfileDB = Left(pProfileDB, pProfileDB.Length - 7).Trim
                        pIs64Bit = True
                    End If
                    ' A profile name that is only the extension, such as ".SQLITE", leaves nothing
                    ' to match and stops here.
                    If pOK Then pOK = pProfileDB.Length > 0

                    ' The "<TORTERIOAcadAppsPath>" placeholder is replaced by the path set in
                    ' Initialize, so that setting must be assigned before this call.
                    If pOK Then pDBPath = My.Settings.OOCConfigDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
                    If pOK Then pOK = pDBPath IsNot Nothing AndAlso pDBPath.Trim.Length > 0
                    If pOK Then pDBParentPath = My.Computer.FileSystem.GetParentPath(pDBPath)
                    If pOK Then pOK = (pDBParentPath IsNot Nothing AndAlso pDBParentPath.Trim.Length > 0 AndAlso My.Computer.FileSystem.DirectoryExists(pDBParentPath.Trim))

                    If pOK Then
                        Dim pPossibleDatabases As ObjectModel.ReadOnlyCollection(Of String) = Nothing
                        ' In a 64-bit process, .sqlite files are searched even when the profile
                        ' name ended with .MDB.
                        If Not TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.running32BIT(False) Then pIs64Bit = True
                        If pIs64Bit Then
                            pPossibleDatabases = My.Computer.FileSystem.GetFiles(pDBParentPath, FileIO.SearchOption.SearchTopLevelOnly, "*.sqlite")
                        Else
                            pPossibleDatabases = My.Computer.FileSystem.GetFiles(pDBParentPath, FileIO.SearchOption.SearchTopLevelOnly, "*.mdb")
                        End If
                        ' Matching runs only with more than one candidate file; with a single file
                        ' the setting stays unchanged.
                        If pPossibleDatabases IsNot Nothing AndAlso pPossibleDatabases.Count > 1 Then
                            ' The meta database setting is reduced to its bare upper-case file
                            ' name without extension, so it can be excluded from the candidates.
                            Dim pNameMeta As String = My.Computer.FileSystem.GetName(My.Settings.OOCConfigMetaDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)).ToUpper.Replace(".SQLITE", "").Replace(".MDB", "")
                            For Each pNameConfig As String In pPossibleDatabases
                                Dim pCName As String = My.Computer.FileSystem.GetName(pNameConfig).ToUpper.Replace(".SQLITE", "").Replace(".MDB", "").Trim
                                If pCName <> pNameMeta Then
                                    If pDefaultDB = "" Then pDefaultDB = pNameConfig
                                    ' EndsWith compares a suffix, so a profile name "XPLANUNG"
                                    ' would also pick PLANUNG.
                                    If pProfileDB.EndsWith(pCName) Then
                                        My.Settings.OOCConfigDatabaseName = pNameConfig
                                        pDBPath = pNameConfig
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Runs when the chosen path does not exist and the folder gave a fallback file.
                    ' The setting is then reset to that file; without one it is kept.
                    If Not FileIO.FileSystem.FileExists(pDBPath) AndAlso pDefaultDB <> "" Then
                        ' The message names the configured file and the fallback, and the setting
                        ' is then replaced by the fallback file.
                        MsgBox("Fehler bei Datenbankauswahl, Datei '" & My.Settings.OOCConfigDatabaseName & "' existiert nicht." & vbNewLine &
                               "Datenbank zurückgesetzt auf" & pDefaultDB)
                        My.Settings.OOCConfigDatabaseName = pDefaultDB
                    End If
                Catch ex2 As Exception
                    'keine Ausgabe, wenn passt
                End Try
            End Sub
            ''' <summary>
            ''' Creates the tab controls that do not exist yet and then, once, the palette set;
            ''' repeat calls reuse both. It runs under On Error Resume Next and checks Err.Number
            ''' after each tab is added.
            ''' </summary>
            Public Shared Sub InitializeValues_UserInterface()
                On Error Resume Next

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                ' Each control is created only while its field is Nothing, so new controls are
                ' built after myFinalize.
                If pOOCMainUI Is Nothing Then pOOCMainUI = New UC_OOCMainUI
                If pOOCDrawingProperties Is Nothing Then pOOCDrawingProperties = New UC_OOCDrawing
                If pOOCProperties Is Nothing Then pOOCProperties = New UC_OOCProperties
                If pOOCDevEnv Is Nothing Then pOOCDevEnv = New UC_OOCDevEnv

                Dim pAddOracleTab As Boolean = False

                If pOOCOracle Is Nothing Then
                    pOOCOracle = New UCOracle
                End If
                ' As shown, InitializeValues_Oracle returns True, so the UCOracle control is
                ' handed to the drawing settings and added as a tab.
                If InitializeValues_Oracle() Then
                    pOOCDrawingProperties.UCOracle = pOOCOracle
                    pAddOracleTab = True
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Oraclemodule couldn't be initialized correctly. Check Correct Installation of OO4O(Oracle Objects 4 Ole)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                    ' Err.Clear keeps an error from that step from blocking creation of the
                    ' palette set below.
                    Err.Clear()
                End If

                'Weiter gehts
                'Dieser Parameter gilt für acad 2000 / 2002
                'Für die 2004 version gibt es diese Aufteilung in verankerte Fenster nicht


                If Err.Number = 0 AndAlso pOOCPalette Is Nothing Then
                    ' The fixed GUID identifies the palette set to AutoCAD, which uses it to keep
                    ' the set's position and size across sessions.
                    pOOCPalette = New Autodesk.AutoCAD.Windows.PaletteSet("OOCMainUIPal", New Guid("27BE74B4-64CF-4779-B7BE-E676E100B581"))
                    With pOOCPalette
                        .MinimumSize = New System.Drawing.Size(200, 500)

                        ' Same version check as in OOCLoad; for such versions the set is created
                        ' with docking disabled.
                        If TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadApp_VersionMain < "18" Then .DockEnabled = Autodesk.AutoCAD.Windows.DockSides.None

                        ' setOwnCombos receives the palette set before any tab is added.
                        pOOCMainUI.setOwnCombos(pOOCPalette)
                        pOOCProperties.setOwnCombos(pOOCPalette)

                        .Add(PalName_OOCMainUI, pOOCMainUI)
                        ' After each Add, a nonzero Err.Number adds an error message carrying the
                        ' Err object; otherwise "loaded" is echoed.
                        If Err.Number <> 0 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (" & PalName_OOCMainUI & ") - Error", Err)
                        Else
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(PalName_OOCMainUI & " loaded", True)
                        End If

                        .Add(PalName_OOCDwgProps, pOOCDrawingProperties)
                        If Err.Number <> 0 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (" & PalName_OOCDwgProps & ") - Error", Err)
                        Else
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(PalName_OOCDwgProps & " loaded", True)
                        End If

                        .Add(PalName_OOCAppProps, pOOCProperties)
                        If Err.Number <> 0 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (" & PalName_OOCAppProps & ") - Error", Err)
                        Else
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(PalName_OOCAppProps & " loaded", True)
                        End If

                        If pAddOracleTab Then
                            .Add(PalName_OOCOracle, pOOCOracle)
                            If Err.Number <> 0 Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (" & PalName_OOCOracle & ") - Error", Err)
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(PalName_OOCOracle & " loaded", True)
                            End If
                        End If

                        .Add(PalName_OOCDevEnv, pOOCDevEnv)
                        If Err.Number <> 0 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (" & PalName_OOCDevEnv & ") - Error", Err)
                        Else
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(PalName_OOCDevEnv & " loaded", True)
                        End If
                    End With
                Else
                    ' Error handling 
                    If Err.Number <> 0 Then
                        ' This branch is also reached when the set already existed; a message is
                        ' added only if an error is pending.
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCMain loading (OOCMainPal) - Error", Err)
                    End If
                End If
                On Error GoTo 0
            End Sub

            Private Shared Function InitializeValues_Oracle() As Boolean
                Dim pResult As Boolean = True
                Try
                    'nur zum Initialisieren
                    pResult = True

                Catch ex As Exception
                    pResult = False
                End Try
                Return pResult
            End Function

            ''' <summary>
            ''' Loads the config data over the settings control's config and meta connections.
            ''' Without ReInit it does nothing while both connection strings equal those of the
            ''' loaded data. Otherwise the old data is finalised, the object tree cleared, new data
            ''' built, and the tree filled only if loading added no error. Without a usable
            ''' connection a warning is added and the second palette tab is shown.
            ''' </summary>
            Public Shared Sub InitializeValues_ConfigData(ReInit As Boolean)
                On Error Resume Next

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                If pOOCProperties IsNot Nothing AndAlso pOOCProperties.DBConn_IsOK Then

                    If Not ReInit AndAlso
                        pOOCConfigData IsNot Nothing AndAlso
                        pOOCConfigData.DBConn_Config.ConnectionString = pOOCProperties.DBConn_Config.ConnectionString AndAlso
                        pOOCConfigData.DBConn_Meta.ConnectionString = pOOCProperties.DBConn_Meta.ConnectionString Then

                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOCConfigData loading", False, , True)

                        ' The old data is finalised before the new object is built.
                        If pOOCConfigData IsNot Nothing Then
                            pOOCConfigData.myFinalize()
                            pOOCConfigData = Nothing
                        End If
                        pOOCMainUI.TREE_OOCObjectStructure.Nodes.Clear()
                        pOOCConfigData = New TORTERIO.OOC.OOCConfig.OOCConfigData(pOOCProperties.DBConn_Config, pOOCProperties.DBConn_Meta)
                        If Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                            pOOCConfigData.OOCObjectsToTree(pOOCMainUI.TREE_OOCObjectStructure.Nodes)
                        End If
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(".... finished", True, , True)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("ConfigurationDatabase not set", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                    ' Activate(1) shows the drawing settings tab, the second one added.
                    pOOCPalette.Activate(1)
                End If
                On Error GoTo 0
            End Sub
            ''' <summary>
            ''' Creates the kernel application connection over AutoCAD's document manager only when
            ''' none exists; a later call keeps the existing one and only reports on it.
            ''' </summary>
            Public Shared Sub InitializeValues_KernelConn()
                On Error Resume Next
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                If pKernelConnApp Is Nothing Then pKernelConnApp = New OOCKernelConnApp(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager)

                If Not pKernelConnApp Is Nothing AndAlso Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("OOCKernelConnection loaded", True)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCKernel loading - Error", Err)
                End If
                On Error GoTo 0
            End Sub

            ''' <summary>
            ''' Releases everything in order: formula evaluator, UCOracle reference, kernel
            ''' connection, config data, palette set, tab controls, and last the AutoCAD connection.
            ''' Under On Error Resume Next a failing step does not stop the rest. Every field is
            ''' checked and cleared, so a second call finds nothing left to release except the two
            ''' unconditional calls.
            ''' </summary>
            Public Shared Sub myFinalize()
                On Error Resume Next

                ExChangeMain.FormulaEvalFinalize()

                ' Only the reference is dropped here.
                If pOOCOracle IsNot Nothing Then
                    pOOCOracle = Nothing
                End If

                ' The kernel connection is finalised before the config data and the user
                ' interface.
                If pKernelConnApp IsNot Nothing Then
                    pKernelConnApp.myFinalize()
                    pKernelConnApp = Nothing
                End If
                If pOOCConfigData IsNot Nothing Then
                    pOOCConfigData.myFinalize()
                    pOOCConfigData = Nothing
                End If
                ' The palette set is closed and disposed before the controls it hosts are
                ' finalised. The controls are then handled only if they are not already disposed;
                ' every field is cleared, so a new start builds new controls.
                If pOOCPalette IsNot Nothing AndAlso Not pOOCPalette.IsDisposed Then
                    pOOCPalette.Close()
                    pOOCPalette.Dispose()
                    pOOCPalette = Nothing
                End If

                If pOOCDevEnv IsNot Nothing AndAlso Not pOOCDevEnv.IsDisposed Then
                    pOOCDevEnv.myFinalize()
                End If
                pOOCDevEnv = Nothing


                If pOOCProperties IsNot Nothing AndAlso Not pOOCProperties.IsDisposed Then
                    pOOCProperties.myFinalize()
                End If
                pOOCProperties = Nothing

                If pOOCMainUI IsNot Nothing AndAlso Not pOOCMainUI.IsDisposed Then
                    pOOCMainUI.myFinalize()
                End If
                pOOCMainUI = Nothing
                ' pOOCDrawingProperties is only cleared, without a myFinalize call.
                pOOCDrawingProperties = Nothing

                ' The AutoCAD connection is closed last, after everything that used it has been
                ' released.
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcDisConnect()
                On Error GoTo 0
            End Sub
        End Class

#End Region

    End Class
End Namespace
