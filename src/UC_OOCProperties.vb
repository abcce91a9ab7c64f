' A WinForms user control that lets the user view and edit the plug-in's application settings in a
' PropertyGrid, grouped into five categories chosen from a combo box. Each category is a nested
' wrapper class whose properties read and write My.Settings directly, so grid edits change the
' in-memory settings at once and are persisted only by the save button or by an import.
' XmlSerializer writes those same wrappers, bundled in OoCAllConfig, on export and reads them back
' on import, so a file round-trips through the same getters and validating setters. The control
' also resolves the file paths for its two database selectors and exposes connections from them.
' It creates, shows and tears down a separate configuration form, and uses the message log's last
' ID to detect failures.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class UC_OOCProperties
	Inherits System.Windows.Forms.UserControl

#Region "interne Objekte"
	'====================================================================================
	'== Konfigurationseinstellung

	Private WithEvents pConfigForm As F_OOCConfig
	'====================================================================================
#End Region

#Region "Initialisierung"
	'====================================================================================
	Private Sub UC_OOCProperties_Load(sender As Object, e As EventArgs) Handles Me.Load
		' Filling runs on Load, so the designer-created child controls exist before items are
		' added and paths are set.
		Me.InitializeValues()
	End Sub

	''' <summary>
	''' Fills the category combo and points both database selectors at their files. It is called
	''' once from Load, and a second call would add the five categories again.
	''' </summary>
	Private Sub InitializeValues()
		'====================================================================================
		'COMB_ConfigPropertyCategories
		Me.COMB_ConfigPropertyCategories.Items.Add("allgemein")
		' The item texts also serve as keys: COMB_ConfigPropertyCategories_SelectedIndexChanged
		' matches on these exact strings, so a new category needs an entry here and a matching
		' Case there.
		Me.COMB_ConfigPropertyCategories.Items.Add("Datenbankzugriff")
		Me.COMB_ConfigPropertyCategories.Items.Add("Symbole")
		Me.COMB_ConfigPropertyCategories.Items.Add("Plot")
		Me.COMB_ConfigPropertyCategories.Items.Add("Exchange")
		' Setting index 0 raises SelectedIndexChanged, which puts a fresh OOCConfigProps_Div into
		' the grid, so the grid is filled before the user touches the combo.
		Me.COMB_ConfigPropertyCategories.SelectedIndex = 0
		'====================================================================================
		Dim dbName As String = My.Settings.OOCConfigDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
		If dbName.ToUpper.EndsWith(".MDB") Then		'MSAccess
			If running32BIT(False) = False Then		'64bit
			Else		'32bit
			End If
		End If		'Microsoft Access

		'====================================================================================
		'PropertyConfig - ConfigDatabase und MetaDatabase setzen
		UC_DBSelect_ConfigDB.AccessFullFileName = My.Settings.OOCConfigDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
		' Both selectors receive the path with the <TORTERIOAcadAppsPath> placeholder replaced by
		' the current TORTERIOAcadAppsPath setting. The settings themselves keep the placeholder,
		' so changing the apps path later moves both files with it.
		UC_DBSelect_MetaDB.AccessFullFileName = My.Settings.OOCConfigMetaDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
		'====================================================================================
	End Sub
#End Region

#Region "übergebene Objekt- und Datenversorgung"
	'=== von außen ==========================================================================
	Public Sub setOwnCombos(ByRef PalSet As Autodesk.AutoCAD.Windows.PaletteSet)
	End Sub
	''' <summary>
	''' Disposes this control through the base class. After this call, neither the control nor its
	''' child controls can be used.
	''' </summary>
	Public Sub myFinalize()
		MyBase.Dispose()
	End Sub

	Public ReadOnly Property DBConn_Config() As ISHDBObject
		Get
			' The setting keeps the <TORTERIOAcadAppsPath> placeholder, and it is resolved against
			' the TORTERIOAcadAppsPath setting on every use. Each read of this property calls
			' GetNewConnection again.
			Return UC_DBSelect_ConfigDB.GetNewConnection(My.Settings.OOCConfigDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath))
		End Get
	End Property
	''' <summary>
	''' Follows the same pattern as DBConn_Config, but uses the meta database setting and its own
	''' selector, and asks that selector for a new connection on every read.
	''' </summary>
	Public ReadOnly Property DBConn_Meta() As ISHDBObject
		Get
			Return UC_DBSelect_MetaDB.GetNewConnection(My.Settings.OOCConfigMetaDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath))
		End Get
	End Property
	''' <summary>
	''' True only when both connections come back non-null. AndAlso stops after the config check, so
	''' when DBConn_Config yields Nothing the meta selector is not asked. Otherwise a single check
	''' requests two new connections.
	''' </summary>
	Public ReadOnly Property DBConn_IsOK() As Boolean
		Get
			Return Not DBConn_Config Is Nothing AndAlso Not DBConn_Meta Is Nothing
		End Get
	End Property
#End Region

#Region "Events"
	''' <summary>
	''' Swaps the object shown in the PropertyGrid according to the combo text. Each wrapper is
	''' created new, but its properties go straight to My.Settings, so a fresh instance shows the
	''' current settings. This is why the import handler calls this method to refresh the grid.
	''' </summary>
	Private Sub COMB_ConfigPropertyCategories_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles COMB_ConfigPropertyCategories.SelectedIndexChanged
		Select Case COMB_ConfigPropertyCategories.Text
			Case "allgemein"
				PG_ConfigProperties.SelectedObject = New OOCConfigProps_Div()
			Case "Datenbankzugriff"
				PG_ConfigProperties.SelectedObject = New OOCConfigProps_DataBaseAccess
			Case "Symbole"
				PG_ConfigProperties.SelectedObject = New OOCConfigProps_Symbols
			Case "Plot"
				PG_ConfigProperties.SelectedObject = New OOCConfigProps_Plot()
			Case "Exchange"
				PG_ConfigProperties.SelectedObject = New OOCConfigProps_Exchange()
			' Reached when the text matches none of the five items, for example when the combo has
			' no selection. The grid is then left empty.
			Case Else
				PG_ConfigProperties.SelectedObject = Nothing
		End Select
	End Sub
	''' <summary>
	''' Remembers the highest message ID before starting, then shows only the messages added since.
	''' For example, with lastID 41 and a start failure logging message 42, just message 42 is
	''' shown; with no new messages nothing pops up.
	''' </summary>
	Private Sub CMD_ConfigStart_Click(sender As Object, e As EventArgs) Handles CMD_ConfigStart.Click
		Dim lastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
		Me.OOCConfigStartUI()
		If TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) > lastID Then TORTERIOMessaging.MessagesShow(lastID, TORTERIOMessaging.MsgTypes.All, Nothing, False, False)
	End Sub

	''' <summary>
	''' Creates the configuration form on first use, initialises it once with this control and
	''' OOC_UiMain.OOCConfigData, and shows it. It takes its own message snapshot, and if any
	''' message of any type is logged during the attempt, the form is torn down. The next call then
	''' starts from a new form instead of reusing a half-initialised one.
	''' </summary>
	Public Sub OOCConfigStartUI()
		Dim lastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
		Try
			' The form is kept in a field between calls. A second click while it is still open
			' reuses it and skips Initialize.
			If Me.pConfigForm Is Nothing Then Me.pConfigForm = New F_OOCConfig()
			If Not Me.pConfigForm Is Nothing Then
				If Not Me.pConfigForm.IsInitialized Then
					Me.pConfigForm.Initialize(Me, OOCAcad.OOC_UiMain.OOCConfigData)
				End If
				' Initialize can leave IsInitialized False, and in that case a message is logged
				' instead of showing the form.
				If pConfigForm.IsInitialized Then
					Me.pConfigForm.myShow()
				Else
					TORTERIOMessaging.MessageAdd2("OOCConfig could not be initialized", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
				End If
			Else
				TORTERIOMessaging.MessageAdd2("OOCConfig could not be started", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
			End If
			' Any new log entry counts as failure here, including the messages written just above.
			' myFinalize runs before Dispose, and clearing the field lets the next call rebuild
			' the form.
			If TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) > lastID AndAlso Not Me.pConfigForm Is Nothing Then
				Me.pConfigForm.myFinalize()
				Me.pConfigForm.Dispose()
				Me.pConfigForm = Nothing
			End If
		Catch ex As Exception
			' The exception is only logged. CMD_ConfigStart_Click's message check then displays it
			' to the user.
			TORTERIOMessaging.MessageAdd2("OOCConfig could not be fully started", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
		End Try
	End Sub
	''' <summary>
	''' Because the field is declared WithEvents, closing the form lands here. The form is disposed
	''' and the field cleared so that OOCConfigStartUI builds a new one next time, and AcSetFocus is
	''' called last.
	''' </summary>
	Private Sub pConfigForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles pConfigForm.FormClosed
		If Not Me.pConfigForm.IsDisposed Then
			Me.pConfigForm.Dispose()
			Me.pConfigForm = Nothing
		End If
		AcSetFocus()
	End Sub

	''' <summary>
	''' Writes My.Settings to disk. Grid edits are already in memory through the property setters;
	''' this handler and the import handler are the places in this control that call
	''' My.Settings.Save.
	''' </summary>
	Private Sub CMD_SettingsSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_SettingsSave.Click
		Try
			My.Settings.Save()
		Catch ex As Exception
			TORTERIOMessaging.MessageAdd2("Fehler beim Speichern der Voreinstellungen", ex, TORTERIOMessaging.MsgTypes.All, True, Nothing)
		End Try
	End Sub

	''' <summary>
	''' Keeps the export button at half the panel width, and nothing is resized while the panel is
	''' hidden. CInt rounds a half to even, so width 301 gives 150.5 and then 150, while width 303
	''' gives 151.5 and then 152.
	''' </summary>
	Private Sub PAN_ConfigSave_Resize(sender As Object, e As EventArgs) Handles PAN_ConfigSave.Resize
		If Me.PAN_ConfigSave.Visible Then
			Me.CMD_ConfigExportToFile.Width = CInt(Me.PAN_ConfigSave.Width / 2)
		End If
	End Sub
	''' <summary>
	''' Writes every category's current settings to a user-chosen XML file. A new OoCAllConfig holds
	''' five fresh wrappers whose getters read My.Settings, so XmlSerializer captures the live
	''' values. This includes PixelKorr, which Browsable(False) hides in the grid but which is still
	''' a public read/write property.
	''' </summary>
	Private Sub CMD_ConfigExportToFile_Click(sender As Object, e As EventArgs) Handles CMD_ConfigExportToFile.Click
		Dim pConfig As New OoCAllConfig
		Dim stream As FileStream = Nothing
		Try
			Dim SaveFileDg As New SaveFileDialog()
			With SaveFileDg
				.CheckFileExists = False
				.AddExtension = True
				.CheckPathExists = True
				.CreatePrompt = False
				.DefaultExt = "xml"
				.Filter = "XML-files (*.xml)|*.xml"
				.InitialDirectory = My.Settings.OOCConfigDirectory_XmlExport
				.OverwritePrompt = True
				Dim ret As Windows.Forms.DialogResult = .ShowDialog()
				If ret = Windows.Forms.DialogResult.OK Then
					Dim fName As String = SaveFileDg.FileName
					' The dialog has already asked before overwriting, so an existing file is
					' deleted here. Without this, FileMode.CreateNew below would throw, because it
					' refuses existing files.
					If FileIO.FileSystem.FileExists(fName) Then
						My.Computer.FileSystem.DeleteFile(fName)
					End If
					' Re-checks after deleting, so CreateNew is only attempted on a free file
					' name.
					If Not FileIO.FileSystem.FileExists(fName) Then
						Dim fDir As String = My.Computer.FileSystem.GetParentPath(SaveFileDg.FileName)
						' The parent directory is created if it is missing. If it still does not
						' exist afterwards, the export stops with a message and no file is
						' written.
						If Not My.Computer.FileSystem.DirectoryExists(fDir) Then
							My.Computer.FileSystem.CreateDirectory(fDir)
						End If
						If My.Computer.FileSystem.DirectoryExists(fDir) Then
							Dim ser As New XmlSerializer(GetType(OoCAllConfig))
							stream = New FileStream(fName, FileMode.CreateNew)
							ser.Serialize(stream, pConfig)
							' The folder is remembered as the start directory for the next export
							' and import dialogs. It stays in memory until My.Settings is saved.
							My.Settings.OOCConfigDirectory_XmlExport = fDir
						Else
							MsgBox("Verzeichnis '" & fDir & "' existiert nicht und kann nicht angelegt werden, Funktion wurde abgebrochen")
						End If
					Else
						MsgBox("Datei existiert bereits und kann nicht überschrieben werden, Funktion wurde abgebrochen")
					End If
				End If
			End With
		Catch ex As Exception
			MsgBox("Unbekannter Fehler bei Export der OoC-ConfigDaten" & vbCrLf & ex.Message)
		Finally
			' The stream is closed on every path, including a failed Serialize. It stays Nothing
			' when the user cancels the dialog or no file is opened.
			If Not stream Is Nothing Then stream.Close()
		End Try
	End Sub
	''' <summary>
	''' Reads an OoCAllConfig from XML. XmlSerializer builds the nested wrappers and assigns each
	''' stored element to its property, and those setters write into My.Settings. The import
	''' therefore takes effect during Deserialize and goes through the same checks and message boxes
	''' as a grid edit. For example, a stored TempLayer_Color of 300 is refused and the old index is
	''' kept.
	''' </summary>
	Private Sub CMD_ConfigImportFromFile_Click(sender As Object, e As EventArgs) Handles CMD_ConfigImportFromFile.Click
		Dim pConfig As New OoCAllConfig
		Dim stream As FileStream = Nothing
		Try
			Dim LoadFileDg As New Windows.Forms.OpenFileDialog()
			With LoadFileDg
				.CheckFileExists = True
				.AddExtension = True
				.CheckPathExists = True
				.DefaultExt = "xml"
				.Filter = "XML-files (*.xml)|*.xml"
				.InitialDirectory = My.Settings.OOCConfigDirectory_XmlExport
				Dim ret As Windows.Forms.DialogResult = .ShowDialog()
				If ret = Windows.Forms.DialogResult.OK Then
					Dim fName As String = .FileName
					If FileIO.FileSystem.FileExists(fName) Then
						Dim ser As New XmlSerializer(GetType(OoCAllConfig))
						' FileMode.Open requires the file to exist, which the check above
						' establishes; any other failure while reading ends in the Catch with the
						' exception text.
						stream = New FileStream(fName, FileMode.Open)
						pConfig = CType(ser.Deserialize(stream), OoCAllConfig)
						' Saves the settings right after Deserialize, so imported values are
						' persisted without pressing the save button.
						My.Settings.Save()
						' Calls the combo handler directly with Nothing arguments to rebuild the
						' grid object. The handler does not use sender or e, so this simply
						' reloads the current category from the updated settings.
						Me.COMB_ConfigPropertyCategories_SelectedIndexChanged(Nothing, Nothing)
					Else
						MsgBox("Datei existiert nicht, Funktion wurde abgebrochen")
					End If
				End If
			End With
		Catch ex As Exception
			' Errors here, including malformed XML, are shown with the exception message instead
			' of being logged through the messaging module.
			MsgBox("Unbekannter Fehler bei Import der OoC-ConfigDaten" & vbCrLf & ex.Message)
		Finally
			If Not stream Is Nothing Then stream.Close()
		End Try
	End Sub

#End Region

#Region "Subklassen für PropertyGrid"
	'=== OOCSettings-Subklassen =============================================================
	<Serializable>
	Public Class OOCConfigProps_Div
#Region "Properties"
		''' <summary>
		''' None of the wrapper classes has fields; each property forwards to one My.Settings entry.
		''' An instance therefore serves only as a view for the PropertyGrid and as an element for
		''' XML export. DisplayName, Description and Category control how the grid shows each entry,
		''' and TORTERIOTypeConv_Boolean makes Boolean values appear as Ja/Nein.
		''' </summary>
		<System.ComponentModel.DisplayName("OOCObjects vom Typ 'Insel/entwidmen' in Tree anzeigen"),
		System.ComponentModel.Description("wenn aktiviert, dann werden in der Tree-Ansicht der OOC-Objekte die 'Insel/entwidmen' mit angezeigt" & vbCrLf &
										  "Eine Änderung dieser Einstellung erfordert Save in der DispRep-Schaltung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean)),
		System.ComponentModel.Category("UserInterface")>
		Public Property ShowIslandObjectsInTree() As Boolean
			Get
				Return My.Settings.ShowIslandObjectsInTree
			End Get
			Set(ByVal value As Boolean)
				My.Settings.ShowIslandObjectsInTree = value
			End Set
		End Property
		''' <summary>
		''' A plain Boolean flag: the grid value is stored as given, with no check and no immediate
		''' effect elsewhere.
		''' </summary>
		<System.ComponentModel.DisplayName("OOCObjects gesamt in Tree anzeigen"),
		System.ComponentModel.Description("wenn aktiviert, dann werden in der Tree-Ansicht alle OOC-Objekte angezeigt, nicht nur die durch aktive OoC-DispReps betroffene" & vbCrLf &
										  "Eine Änderung dieser Einstellung erfordert Save in der DispRep-Schaltung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean)),
		System.ComponentModel.Category("UserInterface")>
		Public Property ShowFullTree() As Boolean
			Get
				Return My.Settings.ShowFullTree
			End Get
			Set(ByVal value As Boolean)
				My.Settings.ShowFullTree = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("ToolTips anzeigen"),
		System.ComponentModel.Description("Stellt die Anzeige von erweiterten Info's als Tooltips ein (für OoC-Object-Tree und Tree-Menüs über rechte Maustaste)"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean)),
		System.ComponentModel.Category("UserInterface")>
		Public Property ShowToolTips() As Boolean
			Get
				Return My.Settings.ShowToolTips
			End Get
			Set(ByVal value As Boolean)
				' Only a real change is forwarded, and setting the same value again does nothing.
				' OOCMainUI.ShowToolTip is set directly, so the main UI picks up the tooltip state
				' without a restart.
				If value <> My.Settings.ShowToolTips Then
					My.Settings.ShowToolTips = value
					OOCAcad.OOC_UiMain.OOCMainUI.ShowToolTip = value
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("CAD-Element nach OOC-Übernahme löschen"),
		System.ComponentModel.Description("wenn aktiviert, dann wird das CAD-Element gelöscht, nachdem aus dem CAD-Element ein OOC-Objekt mittels 'ZUWEISEN' erzeugt wurde"),
		System.ComponentModel.Category("Bearbeitung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property CadGeomDelete() As Boolean
			Get
				Return My.Settings.CadGeom_Delete
			End Get
			Set(ByVal value As Boolean)
				My.Settings.CadGeom_Delete = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("OOCAnnotation automatisch erzeugen"),
		System.ComponentModel.Description("wenn aktiviert, dann wird beim Erstellen eines OOC-Objekts (Fläche und Linienzug) automatisch ein Annotationpünkt generiert"),
		System.ComponentModel.Category("Bearbeitung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property CadGeomAutoSetAnno() As Boolean
			Get
				Return My.Settings.GeomAdd_AutoSetAnno
			End Get
			Set(ByVal value As Boolean)
				My.Settings.GeomAdd_AutoSetAnno = value
			End Set
		End Property
		''' <summary>
		''' The two Dissolve flags are only stored here, and the grid groups them under their own
		''' category.
		''' </summary>
		<System.ComponentModel.DisplayName("Dissolve OOCObject-Ausnahmen abfragen"),
		System.ComponentModel.Description("wenn aktiviert, wird vor der GrenzenAuflösen abgefragt, welche OOCObjectIDs nicht in die Berechnung einbezogen werden"),
		System.ComponentModel.Category("Bearbeitung - Dissolve"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property Dissolve_AskForExludes() As Boolean
			Get
				Return My.Settings.OOCDissolve_AskForExcludes
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCDissolve_AskForExcludes = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("Dissolve Typ 'Entwidmet' aufloesen"),
		System.ComponentModel.Description("wenn aktiviert, werden OOCObjekte des Typs 'Insel/entwidmet' mit dissolved, wenn nicht aktiviert, bleiben diese als Einzelobjekte bestehen"),
		System.ComponentModel.Category("Bearbeitung - Dissolve"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property Dissolve_IncludeNoWid() As Boolean
			Get
				Return My.Settings.OOCDissolve_IncludeNoWid
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCDissolve_IncludeNoWid = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("OOCAttributsabfrage"),
		System.ComponentModel.Description("wenn deaktiviert, dann wird beim Zuweisen eines OOCObjekts keine Attributsabfrage gestellt (die Attributswerte bleiben leer)"),
		System.ComponentModel.Category("Bearbeitung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property AttReq() As Boolean
			Get
				Return My.Settings.OOCAttReq
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCAttReq = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("OOCAttributsabfrage - nur globale Attribute"),
		System.ComponentModel.Description("wenn deaktiviert, dann wird beim Zuweisen eines OOCObjekts keine Attributsabfrage gestellt, wenn nur globale Attribute im OoC-Objekt definiert sind" & vbCrLf &
		 								  "Die Einstellung 'OOCAttributsabfrage' ist vorrangig"),
		System.ComponentModel.Category("Bearbeitung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property AttReq_IfGlobalAttributesOnly() As Boolean
			Get
				Return My.Settings.OOCAttReq_IfOnlyGlobalAtts
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCAttReq_IfOnlyGlobalAtts = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("HilfsLayer-Name"),
		System.ComponentModel.Description("Name des Hilfslayers für Hilfslayerfunktionen"),
		System.ComponentModel.Category("Bearbeitung - Hilfslayer")>
		Public Property TempLayer_Name() As String
			Get
				Return My.Settings.TempLayer_Name
			End Get
			Set(ByVal value As String)
				' This and the later name setters refuse Nothing and the empty string with a
				' message and keep the old value. Accepted names are stored trimmed, so ' Hilfs '
				' is saved as 'Hilfs'.
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.TempLayer_Name = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("HilfsLayer-Farbindex"),
		System.ComponentModel.Description("Farbindex des Hilfslayers für Hilfslayerfunktionen"),
		System.ComponentModel.Category("Bearbeitung - Hilfslayer")>
		Public Property TempLayer_Color() As Short
			Get
				Return My.Settings.TempLayer_Color
			End Get
			Set(ByVal value As Short)
				' Accepts colour indices 1 to 255 only. Both 0 and 256 are refused with a message,
				' and the previous index stays.
				If value > 0 AndAlso value < 256 Then
					My.Settings.TempLayer_Color = value
				Else
					MsgBox("Farbindex muss zwischen 1 und 255 liegen", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property

		<System.ComponentModel.DisplayName("Flächenprüfung-LayerName"),
		System.ComponentModel.Description("Name des Layers für Ergebniselemente aus Flächenprüfung"),
		System.ComponentModel.Category("Prüfung")>
		Public Property GeomAuditLayer_Name() As String
			Get
				Return My.Settings.GeomAudit_LayerName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.GeomAudit_LayerName = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Flächenprüfung-Ausschliessungs-LayerNameSuffix"),
		System.ComponentModel.Description("Suffix für Name des Layers für Ergebniselemente aus Flächenprüfung, auf welchem Linien liegen, die als OK anzusehen sind und daher in der neuen Prüfung nicht mehr darzustellen sind"),
		System.ComponentModel.Category("Prüfung")>
		Public Property GeomAuditIgnoreSuffix_LayerName() As String
			Get
				Return My.Settings.GeomAudit_CheckIgnoreSuffixLayerName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.GeomAudit_CheckIgnoreSuffixLayerName = value.Trim
				Else
					MsgBox("LayerNameSuffix muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("BereinigungsTopologie-Name"),
		System.ComponentModel.Description("Name der Topologie, die temporär für Erzeugung geschlossener Polylinien generiert wird"),
		System.ComponentModel.Category("Bereinigung")>
		Public Property CleanTopo_Name() As String
			Get
				Return My.Settings.GeomClean_TopoName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.GeomClean_TopoName = value.Trim
				Else
					MsgBox("TopologieName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("BereinigungsLayer-Name1"),
		System.ComponentModel.Description("Name des Layers, auf den zu Elemente zur Bereinigung hinkopiert werden"),
		System.ComponentModel.Category("Bereinigung")>
		Public Property CleanLayer_Name1() As String
			Get
				Return My.Settings.GeomClean_Layer1
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.GeomClean_Layer1 = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("BereinigungsLayer-Name2"),
		System.ComponentModel.Description("Name des Layers, auf den vor 'geschlossene Polylinien erstellen' temporäre Topologieelemente gespeichert werden"),
		System.ComponentModel.Category("Bereinigung")>
		Public Property CleanLayer_Name2() As String
			Get
				Return My.Settings.GeomClean_Layer2
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.GeomClean_Layer2 = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("BereinigungsLayer-Name3"),
		System.ComponentModel.Description("Name des Layers, auf den die geschlossenen Polylinien nach Bereinigung und temp. Topologiebildung gelegt werden"),
		System.ComponentModel.Category("Bereinigung")>
		Public Property CleanLayer_Name3() As String
			Get
				Return My.Settings.GeomClean_Layer3
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.GeomClean_Layer3 = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Bereinigungstoleranz"),
		System.ComponentModel.Description("Toleranz für Bereinigung (Abstandswert)"),
		System.ComponentModel.Category("Bereinigung")>
		Public Property CleanTolerance() As Double
			Get
				Return My.Settings.GeomClean_Tolerance
			End Get
			Set(ByVal value As Double)
				' Only strictly positive tolerances are stored. A value of 0.0 or below is
				' refused, and the old tolerance is kept.
				If value > 0.0 Then
					My.Settings.GeomClean_Tolerance = value
				Else
					MsgBox("Wert muss > 0.0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Bereinigungsversuche"),
		System.ComponentModel.Description("Maximale Anzahl der Bereinigungsversuche"),
		System.ComponentModel.Category("Bereinigung")>
		Public Property CleanMaxPassCount() As Integer
			Get
				Return My.Settings.GeomClean_MaxPassCount
			End Get
			Set(ByVal value As Integer)
				' At least one pass is required, so 0 or a negative count is refused.
				If value > 0 Then
					My.Settings.GeomClean_MaxPassCount = value
				Else
					MsgBox("Wert muss > 0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("BereinigungsTopologie-freie Grenzen ignorieren"),
		System.ComponentModel.Description("bei der Erzeugung der temporären Topologie werden freie Grenzen (nicht schliessbare Flächen) ignoriert"),
		System.ComponentModel.Category("Bereinigung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property CleanTopo_IgnoreIncompleteAreas() As Boolean
			Get
				Return My.Settings.GeomClean_TopoIgnoreIncompleteAreas
			End Get
			Set(value As Boolean)
				My.Settings.GeomClean_TopoIgnoreIncompleteAreas = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("OOC-SelektionsFilter inkludiert 'leere' Elemente"),
		System.ComponentModel.Description("bei eingeschaltetem OOC-SelektionsFilter werden Elemente ohne OOC-Informationen mit selektiert, wenn 'FALSE', dann werden ausschließlich OOC-BasisElemente gewählt"),
		System.ComponentModel.Category("Bearbeitung - Selektion"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property IncludeEmptyGeom() As Boolean
			Get
				Return My.Settings.OOCSelect_IncludeEmptyGeom
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCSelect_IncludeEmptyGeom = value
			End Set
		End Property
		''' <summary>
		''' Like the other flags, this is only stored. The PSLTSCALE warning in the description is
		''' not checked anywhere in this control.
		''' </summary>
		<System.ComponentModel.DisplayName("Linientypfaktor maßstabsabhängig"),
		System.ComponentModel.Description("wenn aktiviert, wird der Linientypfaktor von Sollmaßstab auf Istmaßstab umgerechnet" & vbCrLf &
										  "Wenn z.B. die DispRep als Sollmaßstab 1:5000 eingestellt hat, für die Berechnung der Darstellung als Istmaßstab aber 1:10000 eingestellt ist, dann wird, wenn diese Eigenschaft aktiviert ist, der Linientypfaktor von 1:5000 auf 1:10000 umgerechnet." & vbCrLf &
										  "VORSICHT: sollte nur verwendet werden, wenn PSLTSCALE auf 0 eingestellt ist."),
		System.ComponentModel.Category("Darstellung"),
		System.ComponentModel.TypeConverterAttribute(GetType(TORTERIOTypeConv_Boolean))>
		Public Property LineTypeScale_RecalcByScale() As Boolean
			Get
				Return My.Settings.OOCLineTypeScale_RecalcByScale
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCLineTypeScale_RecalcByScale = value
			End Set
		End Property
		''' <summary>
		''' DefaultValue(0) lets the grid show 0 as the default and offer a reset to it. Only 0 and
		''' 1 pass the setter, so for example 2 is refused with a message.
		''' </summary>
		<System.ComponentModel.DisplayName("OffsetGapType"),
		System.ComponentModel.DefaultValue(0),
		System.ComponentModel.Description("Offsettyp für Bandberechnung (0...normal, 1...abgerundete Ecken der versetzten Kante)" & vbCrLf &
										  "1 ist in Fällen notwendig, in denen AutoCAD nicht richtig versetzt und dadurch Bandelemente von OOC nicht gerechnet werden können/fehlen"),
		System.ComponentModel.Category("Darstellung")>
		Public Property OOCOffsetGapType() As Integer
			Get
				Return My.Settings.OOCOffsetGapType
			End Get
			Set(ByVal value As Integer)
				If value = 0 OrElse value = 1 Then
					My.Settings.OOCOffsetGapType = value
				Else
					MsgBox("Erlaubte Werte für OffsetGapType sind 0 oder 1")
				End If
			End Set
		End Property
#End Region
	End Class
	<Serializable>
	Public Class OOCConfigProps_DataBaseAccess
#Region "Properties"
		''' <summary>
		''' The database wrapper follows the same forwarding pattern for the two database file
		''' names. The stored value keeps any &lt;TORTERIOAcadAppsPath&gt; placeholder, which is
		''' resolved only for the existence check.
		''' </summary>
		<System.ComponentModel.DisplayName("OOC-KonfigDB"),
		System.ComponentModel.Description("Datenbankname der OOC-Konfigurationsdatenbank"),
		System.ComponentModel.Category("Datenbank")>
		Public Property ConfigDBName() As String
			Get
				Return My.Settings.OOCConfigDatabaseName
			End Get
			Set(ByVal value As String)
				' The checks run in order: empty input first, then the file behind the resolved
				' path must exist, then the name must end in .mdb or .sqlite in any letter case.
				' For example, a name ending in '.SQLite' passes once its resolved file exists,
				' because ToUpper turns the ending into .SQLITE. A name ending in '.db' fails the
				' last test even if the file exists.
				If value Is Nothing OrElse value.Length <= 0 Then
					MsgBox("Angabe muss auf eine gültige OOC-Datenbank zeigen")
				ElseIf Not FileIO.FileSystem.FileExists(Replace(value, "<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)) Then
					MsgBox("Datenbankname '" & value & "' existiert nicht", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				ElseIf Not (value.ToUpper.EndsWith(".MDB") OrElse value.ToUpper.EndsWith(".SQLITE")) Then
					MsgBox("Dateiname '" & value & "' ist keine Datenbank", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				Else
					' The restart notice appears only when the name actually changes. The value is
					' stored in either case, so confirming the same name is silent.
					If My.Settings.OOCConfigDatabaseName <> value Then MsgBox("Bitte Einstellungen als Vorgabe speichern, danach muß CAD-App (AutoCAD/BricsCAD/...) und OOC neu gestartet werden", MsgBoxStyle.OkOnly, "OOC - Hinweis")
					My.Settings.OOCConfigDatabaseName = value
				End If
			End Set
		End Property

		<System.ComponentModel.DisplayName("OOC-MetaDB"),
		System.ComponentModel.Description("Datenbankname der OOC-Metadatenbank"),
		System.ComponentModel.Category("Datenbank")>
		Public Property MetaDBName() As String
			Get
				Return My.Settings.OOCConfigMetaDatabaseName
			End Get
			Set(ByVal value As String)
				If value Is Nothing OrElse value.Length <= 0 Then
					MsgBox("Angabe muss auf eine gültige OOC-Datenbank zeigen")
				ElseIf Not FileIO.FileSystem.FileExists(Replace(value, "<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)) Then
					MsgBox("Datenbankname '" & value & "' existiert nicht", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				ElseIf Not (value.ToUpper.EndsWith(".MDB") OrElse value.ToUpper.EndsWith(".SQLITE")) Then
					MsgBox("Dateiname '" & value & "' ist keine Datenbank", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				Else
					' Applies the same checks as ConfigDBName, but shows its own restart notice
					' when the meta database name changes.
					If My.Settings.OOCConfigMetaDatabaseName <> value Then MsgBox("AutoCAD und OOC muss neu gestartet werden", MsgBoxStyle.OkOnly, "OOC - Hinweis")
					My.Settings.OOCConfigMetaDatabaseName = value
				End If
			End Set
		End Property
#End Region
	End Class
	<Serializable>
	Public Class OOCConfigProps_Symbols
#Region "Properties"
		<System.ComponentModel.DisplayName("SymbolPfade"),
		System.ComponentModel.Description("Verzeichnis(se), in denen zu verwendende AutoCAD-Symbole liegen, bei Mehrfachangaben durch ';' trennen."),
		System.ComponentModel.Category("Pfade")>
		Public Property SymbolPaths() As String
			Get
				Return My.Settings.OOCSymbolDirNames
			End Get
			Set(ByVal value As String)
				If value Is Nothing OrElse value.Length <= 0 Then
					MsgBox("Pfadangabe muss auf zumindest ein gültiges Verzeichnis verweisen")
				Else
					' Commas are accepted as separators and turned into semicolons before
					' splitting. 'a;;b,c' becomes 'a', '', 'b', 'c', the empty part is skipped,
					' and only a, b and c are tested. A missing directory only triggers a message
					' for that entry; the whole string is still stored exactly as typed, commas
					' included.
					Dim DirNames() As String = value.Replace(",", ";").Split(CChar(";"))
					For Each DirName As String In DirNames
						If DirName.Length > 0 Then
							If Not My.Computer.FileSystem.DirectoryExists(Replace(DirName, "<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)) Then
								MsgBox("Verzeichnis '" & DirName & "' existiert nicht", MsgBoxStyle.OkOnly, "OOC - Hinweis")
							End If
						End If
					Next
					My.Settings.OOCSymbolDirNames = value
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Faktor"),
		System.ComponentModel.Description("Umrechnungsfaktor (Multiplikator) zu Einheiten in Zeichnung"),
		System.ComponentModel.Category("Flächenbilanz - Flächenangabe")>
		Public Property AreaBal_Factor() As Double
			Get
				Return My.Settings.AreaBal_Factor
			End Get
			Set(ByVal value As Double)
				' Only a positive factor is accepted, so 0.0 is refused with a message.
				If value > 0.0 Then
					My.Settings.AreaBal_Factor = value
				Else
					MsgBox("Wert muß > 0.0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Dezimalzeichen"),
		System.ComponentModel.Description("Dezimalzeichen"),
		System.ComponentModel.Category("Flächenbilanz - Flächenangabe")>
		Public Property AreaBal_DecChar() As String
			Get
				Return My.Settings.AreaBal_DecChar
			End Get
			Set(ByVal value As String)
				' Stores the trimmed text, so ' , ' becomes ','. A value that is blank after
				' trimming is refused.
				If value.Trim.Length > 0 Then
					My.Settings.AreaBal_DecChar = value.Trim
				Else
					MsgBox("Wert muß zumindest ein Zeichen enthalten", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Dezimalstellen"),
		System.ComponentModel.Description("Anzahl der angezeigten Dezimalstellen"),
		System.ComponentModel.Category("Flächenbilanz - Flächenangabe")>
		Public Property AreaBal_DecPlaces() As Integer
			Get
				Return My.Settings.AreaBal_DecPlaces
			End Get
			Set(ByVal value As Integer)
				' Zero decimal places is allowed, and only negative counts are refused.
				If value >= 0 Then
					My.Settings.AreaBal_DecPlaces = value
				Else
					MsgBox("Wert muß >= 0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Prefix"),
		System.ComponentModel.Description("Prefix für Flächenangabe"),
		System.ComponentModel.Category("Flächenbilanz - Flächenangabe")>
		Public Property AreaBal_Prefix() As String
			Get
				Return My.Settings.AreaBal_Prefix
			End Get
			Set(ByVal value As String)
				' Prefix and suffix are stored as given, with no checks, so an empty string is
				' accepted.
				My.Settings.AreaBal_Prefix = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("Suffix"),
		System.ComponentModel.Description("Suffix für Flächenangabe"),
		System.ComponentModel.Category("Flächenbilanz - Flächenangabe")>
		Public Property AreaBal_Suffix() As String
			Get
				Return My.Settings.AreaBal_Suffix
			End Get
			Set(ByVal value As String)
				My.Settings.AreaBal_Suffix = value
			End Set
		End Property
#End Region
	End Class
	<Serializable>
	Public Class OOCConfigProps_Plot
#Region "Properties"
		''' <summary>
		''' The plot wrapper uses the same forwarding pattern for overview marking, the attribute
		''' names of the sheet definition block, and plot file output.
		''' </summary>
		<System.ComponentModel.DisplayName("Polylinie zeichnen"),
		System.ComponentModel.Description("Der Ausschnitt des Detailfensters wird im Überscihtsfenster durch eine Polylinie hervorgehoben"),
		System.ComponentModel.Category("Übersichts-Fenster")>
		Public Property DrawPlineInOverview() As Boolean
			Get
				Return My.Settings.OOCMBPlot_DrawPlineInOverview
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCMBPlot_DrawPlineInOverview = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("Schraffur zeichnen"),
		System.ComponentModel.Description("Der Ausschnitt des Detailfensters wird im Überscihtsfenster durch eine Schraffur hervorgehoben"),
		System.ComponentModel.Category("Übersichts-Fenster")>
		Public Property DrawHatchInOverview() As Boolean
			Get
				Return My.Settings.OOCMBPlot_DrawHatchInOverview
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCMBPlot_DrawHatchInOverview = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("Polylinie-LayerName"),
		System.ComponentModel.Description("Name des Layers für Polylinien-Markierung"),
		System.ComponentModel.Category("Übersichts-Fenster")>
		Public Property DrawPlineLayerName() As String
			Get
				Return My.Settings.OOCMBPlot_DrawPlineLayerName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlot_DrawPlineLayerName = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Schraffur-LayerName"),
		System.ComponentModel.Description("Name des Layers für Schraffur-Markierung"),
		System.ComponentModel.Category("Übersichts-Fenster")>
		Public Property DrawHatchLayerName() As String
			Get
				Return My.Settings.OOCMBPlot_DrawHatchLayerName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlot_DrawHatchLayerName = value.Trim
				Else
					MsgBox("LayerName muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: Mappenblatt-X"),
		System.ComponentModel.Description("Attributsbezeichnung für MappenblattNummer-X"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property MappenblattnummerX() As String
			Get
				Return My.Settings.OOCMBPlotAtt_MappenblattnummerX
			End Get
			Set(ByVal value As String)
				' Attribute names follow the same rule as layer names: they cannot be empty and
				' are stored trimmed.
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_MappenblattnummerX = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: Mappenblatt-Y"),
		System.ComponentModel.Description("Attributsbezeichnung für MappenblattNummer-Y"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property MappenblattnummerY() As String
			Get
				Return My.Settings.OOCMBPlotAtt_MappenblattnummerY
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_MappenblattnummerY = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: PC3"),
		System.ComponentModel.Description("Attributsbezeichnung für PC3-Dateiname"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property PC3() As String
			Get
				Return My.Settings.OOCMBPlotAtt_PC3
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_PC3 = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: CTB"),
		System.ComponentModel.Description("Attributsbezeichnung für CTB-Dateiname"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property CTB() As String
			Get
				Return My.Settings.OOCMBPlotAtt_CTB
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_CTB = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: PapierFormatName"),
		System.ComponentModel.Description("Attributsbezeichnung für PapierFormatName (muss bereits definiert sein)"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property PaperFormatName() As String
			Get
				Return My.Settings.OOCMBPlotAtt_PaperFormatName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_PaperFormatName = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: LayerNoPlot"),
		System.ComponentModel.Description("Attributsbezeichnung für Angabe von Layern, die nicht geplottet werden sollen"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property LayerNoPlot() As String
			Get
				Return My.Settings.OOCMBPlotAtt_LayerNoPlot
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_LayerNoPlot = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: LayoutTemplateDwg"),
		System.ComponentModel.Description("Attributsbezeichnung für Angabe des Zeichnungsnamens, aus welchem Layout importiert werden soll"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property LayoutTemplateDwg() As String
			Get
				Return My.Settings.OOCMBPlotAtt_LayoutTemplateDwg
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_LayoutTemplateDwg = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("Att: LayoutName"),
		System.ComponentModel.Description("Attributsbezeichnung für Angabe des Layouts, das importiert werden soll"),
		System.ComponentModel.Category("Mappenblatt-PlotDef-Block")>
		Public Property LayoutName() As String
			Get
				Return My.Settings.OOCMBPlotAtt_LayoutName
			End Get
			Set(ByVal value As String)
				If value IsNot Nothing AndAlso value.Length > 0 Then
					My.Settings.OOCMBPlotAtt_LayoutName = value.Trim
				Else
					MsgBox("Attributsbezeichnung muss zumindest 1 Zeichen lang sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
				End If
			End Set
		End Property
		''' <summary>
		''' Browsable(False) hides this from the PropertyGrid. It is still a public read/write
		''' property and is therefore part of the XML export and import.
		''' </summary>
		<System.ComponentModel.DisplayName("PixelKorrektur"),
		System.ComponentModel.Description("Autodesk-Map erzeugt bei Tiff-Ausgabe am rechten und am oberen Rand 1-2 Pixel in weiss, diese werden bei TRUE abgeschnitten"),
		System.ComponentModel.Category("PlotFile-Erzeugung"),
		System.ComponentModel.Browsable(False)>
		Public Property PixelKorr() As Boolean
			Get
				Return My.Settings.OOCMBPlot_TiffErrCorrectionOn
			End Get
			Set(ByVal value As Boolean)
				My.Settings.OOCMBPlot_TiffErrCorrectionOn = value
			End Set
		End Property
		<System.ComponentModel.DisplayName("PlotFileDirectory"),
		System.ComponentModel.Description("Verzeichnis für Dateiausgabe, '<DwgDir>' dient als Ersatz für das Verzeichnis, in der die Zeichnung gespeichert ist"),
		System.ComponentModel.Category("PlotFile-Erzeugung")>
		Public Property PltOutDir() As String
			Get
				Return My.Settings.OOCMBPlot_TiffOutDir
			End Get
			Set(ByVal value As String)
				' A blank directory is not refused; it is replaced by the placeholder '<DwgDir>'.
				If value.Trim.Length > 0 Then
					My.Settings.OOCMBPlot_TiffOutDir = value.Trim()
				Else
					My.Settings.OOCMBPlot_TiffOutDir = "<DwgDir>"
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("PlotTiff Version"),
		System.ComponentModel.Description("Modulversion für Erstellung von TIFF-Dateien, 1 über Plot, 2 direkte Augabe ... qualitativ unterschiedlich, BricsCAD kann nur mit neuer (2) Ausgabe arbeiten."),
		System.ComponentModel.Category("PlotFile-Erzeugung")>
		Public Property PltTiffVersion() As Integer
			Get
				Return My.Settings.OOCMBPlot_TiffOutVersion
			End Get
			Set(ByVal value As Integer)
				' Only 1 and 2 pass. For example, 0 or 3 is refused and the old version stays.
				If value > 0 AndAlso value < 3 Then
					My.Settings.OOCMBPlot_TiffOutVersion = value
				Else
					MsgBox("PlotTiff Version kann nur auf 1 oder 2 gesetzt werden")
				End If
			End Set
		End Property
#End Region
	End Class
	<Serializable>
	Public Class OOCConfigProps_Exchange
#Region "Properties"
		<System.ComponentModel.DisplayName("ExportType"),
		System.ComponentModel.Description("Exportversion auswählen (0...alte Version,Shape-Daten werden neu generiert / 1...über FDO angefügte Shape-Daten werden befüllt / 2...TORTERIO-eigener SHP-Import und -Export Library)"),
		System.ComponentModel.Category("Exchange-Export")>
		Public Property ExportType() As Integer
			Get
				Return My.Settings.OOCExchange_ExportType
			End Get
			Set(ByVal value As Integer)
				' Accepts 0, 1 or 2, and any other number keeps the previous export type.
				If value >= 0 AndAlso value <= 2 Then
					My.Settings.OOCExchange_ExportType = value
				Else
					MsgBox("Ungültige Angabe, erlaubt: 0 oder  (bei alter OoC Version nur bis 1, bei OoC2 bis 2)")
				End If
			End Set
		End Property
		<System.ComponentModel.DisplayName("ShpImportEvalMode"),
		System.ComponentModel.Description("Importevaluierungs-Version auswählen (0...alte Version, Datenevaluierung über IPC / 1..neue Version, Datenevaluierung über 64bit ActiveX) / 2..neueste Version über ClearScript inProcess"),
		System.ComponentModel.Category("Exchange-Export")>
		Public Property ShpImportEvalMode() As Integer
			Get
				Return My.Settings.OOCExchange_SHPImportEvalMode
			End Get
			Set(ByVal value As Integer)
				' Applies the same range check from 0 to 2 as ExportType.
				If value >= 0 AndAlso value <= 2 Then
					My.Settings.OOCExchange_SHPImportEvalMode = value
				Else
					MsgBox("Ungültige Angabe, erlaubt: 0 oder 2")
				End If
			End Set
		End Property
#End Region
	End Class
	<Serializable>
	Public Class OoCAllConfig
		''' <summary>
		''' Each field holds a fresh wrapper. The wrappers carry no state of their own, so this
		''' class is only the XML envelope that groups the five categories. XmlSerializer writes
		''' these public fields as elements in declaration order.
		''' </summary>
		Public ConfigProps_Div As New OOCConfigProps_Div
		Public ConfigProps_DataBaseAccess As New OOCConfigProps_DataBaseAccess
		Public ConfigProps_Symbols As New OOCConfigProps_Symbols
		Public ConfigProps_Plot As New OOCConfigProps_Plot
		Public ConfigProps_Exchange As New OOCConfigProps_Exchange
	End Class
#End Region

#Region "Typconverter"
	''' <summary>
	''' Shows Boolean grid values as words. ConvertTo turns True into 'Ja' and False into 'Nein',
	''' and ConvertFrom gives True only for 'JA' in any letter case. Through ConvertTo, the
	''' True/False dropdown from BooleanConverter appears as Ja/Nein.
	''' </summary>
	Public Class TORTERIOTypeConv_Boolean
		Inherits System.ComponentModel.BooleanConverter
		Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
			' Any text other than Ja becomes False instead of an error: 'ja' gives True, while
			' 'Nein', 'yes' or a typo give False.
			Return value.ToString.ToUpper = "JA"
		End Function
		Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
			' Returns the word whatever destinationType is requested.
			Return IIf(CBool(value), "Ja", "Nein").ToString
		End Function
	End Class
#End Region
End Class
