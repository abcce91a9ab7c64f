Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.OOC.OOCAcad

''' <summary>Jobs of the program-settings palette and the configuration editor (with its window lifecycle), and plot.</summary>
Public Class SettingsPlotTests

    ''' <summary>The program-settings palette, its tab clicked (the control loads when it is first shown).</summary>
    Private Shared ReadOnly Property Props As UC_OOCProperties
        Get
            ' Each read of Props runs the session start again, then fetches the palette from the
            ' non-public shared field pOOCProperties of OOC_UiMain by reflection.
            OOCSession.Start()
            Dim uc = CType(GetType(OOC_UiMain).GetField("pOOCProperties", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), UC_OOCProperties)
            ' The palette sits on a TabPage inside a TabControl; selecting that page shows the
            ' control, and DoEvents lets the queued messages run before the palette is returned.
            Dim page = CType(uc.Parent, TabPage)
            CType(page.Parent, TabControl).SelectedTab = page
            Application.DoEvents()
            Return uc
        End Get
    End Property

    ''' <summary>Answers the next modal form whose type is named typeName (a timer runs while the modal loop runs).</summary>
    Private Shared Function AnswerForm(typeName As String, action As Action(Of Form), Optional repeat As Boolean = False) As Timer
        ' Ticks every 50 ms. A Windows Forms timer ticks through the message loop, and ShowDialog
        ' pumps its own loop, so the handler still runs while the caller is blocked in a modal
        ' form.
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                ' Only visible modal forms are matched, and only by the short type
                                ' name, without namespace.
                                Dim f = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.Modal AndAlso x.GetType().Name = typeName)
                                ' No matching form is open yet, so the timer simply waits for the
                                ' next tick.
                                If f Is Nothing Then Return
                                ' A one-shot answerer stops and disposes itself before acting, so
                                ' a form opened as a result of the answer is not caught by the
                                ' same timer. With repeat it keeps answering every match until the
                                ' caller disposes the returned timer.
                                If Not repeat Then
                                    tm.Stop()
                                    tm.Dispose()
                                End If
                                action(f)
                            End Sub
        tm.Start()
        ' The timer is returned so that a repeating answerer can be disposed once the modal work
        ' is done.
        Return tm
    End Function

    ''' <summary>Answers the next message box with the button of the result (the last one: Mono marks No as Cancel too) and keeps its text.</summary>
    Private Shared Function AnswerMsgBox(result As DialogResult, Optional texts As List(Of String) = Nothing, Optional repeat As Boolean = False) As Timer
        ' MessageBoxForm is the type name Mono gives its message box window.
        Return AnswerForm("MessageBoxForm", Sub(f)
                                         ' When no list is passed, the null-conditional skips the
                                         ' whole call, so the private msgbox_text field is not
                                         ' even read.
                                         texts?.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                         ' The last button carrying the result is taken. When the
                                         ' result is Cancel in a Yes/No/Cancel box, the No button
                                         ' also carries Cancel, so the first match would be the
                                         ' wrong button.
                                         Dim b = f.Controls.OfType(Of Button).LastOrDefault(Function(x) x.DialogResult = result)
                                         ' When no button carries the result, setting DialogResult
                                         ' on the modal form closes it with that result.
                                         If b IsNot Nothing Then b.PerformClick() Else f.DialogResult = result
                                     End Sub, repeat)
    End Function

    ''' <summary>Answers the next file dialog: types the full file name and presses Open/Save.</summary>
    Private Shared Sub AnswerFileDialog(fileName As String)
        ' DialogForm is the window of Mono's file dialog, and its private field owner holds the
        ' FileDialog object itself.
        AnswerForm("DialogForm", Sub(f)
                                     Dim dlg = f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                                     ' The fields are looked up on FileDialog, not on
                                     ' dlg.GetType(), because reflection does not return private
                                     ' fields declared on a base class.
                                     Dim fld = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dlg)
                                     CType(fld("fileNameComboBox"), ComboBox).Text = fileName
                                     CType(fld("openSaveButton"), Button).PerformClick()
                                 End Sub)
    End Sub

    ''' <summary>Sets a property as the grid does: through its descriptor, found by the name the grid shows.</summary>
    Private Shared Sub GridSet(obj As Object, displayName As String, value As Object)
        ' The property is found by DisplayName, not by code name, so the labels shown in the grid
        ' can be used; First throws when no property has that label. Setting through the
        ' descriptor runs the property setter, including its checks and message boxes.
        Dim pd = System.ComponentModel.TypeDescriptor.GetProperties(obj).Cast(Of System.ComponentModel.PropertyDescriptor).First(Function(p) p.DisplayName = displayName)
        pd.SetValue(obj, value)
    End Sub

    ''' <summary>
    ''' Choosing a category in the combo box swaps the object shown in the grid; that object is
    ''' returned so tests can check its type and set values on it.
    ''' </summary>
    Private Shared Function SelectCategory(name As String) As Object
        Props.COMB_ConfigPropertyCategories.SelectedItem = name
        Return Props.PG_ConfigProperties.SelectedObject
    End Function

    <Fact>
    Public Sub ProgramSettings_ByCategory_SetValues_AndRefuseABadColour()
        ' The five categories must appear in exactly this order.
        Dim cats = Props.COMB_ConfigPropertyCategories.Items.Cast(Of String).ToArray()
        Assert.Equal(New String() {"allgemein", "Datenbankzugriff", "Symbole", "Plot", "Exchange"}, cats)
        ' My.Settings is shared by all tests, so the old values are kept and restored in Finally.
        Dim oldColor = TORTERIO.OOC.My.Settings.TempLayer_Color
        Dim oldVersion = TORTERIO.OOC.My.Settings.OOCMBPlot_TiffOutVersion
        Try
            Dim div = SelectCategory("allgemein")
            Assert.IsType(Of UC_OOCProperties.OOCConfigProps_Div)(div)
            ' 3 lies inside 1..255 and is accepted, so no message box answerer is armed for it.
            GridSet(div, "HilfsLayer-Farbindex", CShort(3))
            Dim texts As New List(Of String)
            ' The answerer must be armed before the refused set, because the setter shows the
            ' message box modally and GridSet does not return until it is closed.
            AnswerMsgBox(DialogResult.OK, texts)
            ' 300 lies outside 1..255, so the setter refuses it. The setting keeps the 3 from
            ' before, and exactly one message is collected.
            GridSet(div, "HilfsLayer-Farbindex", CShort(300))
            Assert.Equal("Farbindex muss zwischen 1 und 255 liegen", texts.Single())
            Assert.Equal(CShort(3), TORTERIO.OOC.My.Settings.TempLayer_Color)

            Dim plot = SelectCategory("Plot")
            Assert.IsType(Of UC_OOCProperties.OOCConfigProps_Plot)(plot)
            ' The Plot object writes the TIFF version straight through to the setting.
            GridSet(plot, "PlotTiff Version", 2)
            Assert.Equal(2, TORTERIO.OOC.My.Settings.OOCMBPlot_TiffOutVersion)
            Assert.IsType(Of UC_OOCProperties.OOCConfigProps_Exchange)(SelectCategory("Exchange"))
        Finally
            TORTERIO.OOC.My.Settings.TempLayer_Color = oldColor
            TORTERIO.OOC.My.Settings.OOCMBPlot_TiffOutVersion = oldVersion
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseChoice_ShowsTheDatabases_AndTakesOnlyExistingDatabaseFiles()
        Dim dbDir = Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "ConfigDB")
        ' The first segment of the connection string, after Data Source=, is normalised with
        ' GetFullPath so that it compares equal to the combined path.
        Assert.Equal(Path.Combine(dbDir, "OOC_Config_RpOOE.sqlite"), Path.GetFullPath(Props.UC_DBSelect_ConfigDB.ConnectionString.Split(";"c)(0).Substring("Data Source=".Length)))
        Assert.EndsWith("OOCConfigMeta.sqlite", Props.UC_DBSelect_MetaDB.ConnectionString.Split(";"c)(0))
        Dim oldName = TORTERIO.OOC.My.Settings.OOCConfigDatabaseName
        ' A valid copy of the config database and a text file that is not a database are placed
        ' side by side in the same directory.
        Dim copy = Path.Combine(dbDir, "OOC_Config_Copy.sqlite")
        File.Copy(Path.Combine(dbDir, "OOC_Config_RpOOE.sqlite"), copy, True)
        File.WriteAllText(Path.Combine(dbDir, "notes.txt"), "no database")
        Try
            Dim acc = SelectCategory("Datenbankzugriff")
            Dim texts As New List(Of String)
            ' Each answerer is one-shot, so one is armed before each of the three sets. Every set
            ' raises exactly one box, and all of them go into texts in order.
            AnswerMsgBox(DialogResult.OK, texts)
            ' Paths are given with the <TORTERIOAcadAppsPath> prefix, the form the setting
            ' expects.
            GridSet(acc, "OOC-KonfigDB", "<TORTERIOAcadAppsPath>\TORTERIOOoC\ConfigDB\notes.txt")
            AnswerMsgBox(DialogResult.OK, texts)
            GridSet(acc, "OOC-KonfigDB", "<TORTERIOAcadAppsPath>\TORTERIOOoC\ConfigDB\missing.sqlite")
            ' Neither refused value (the non-database file, the missing file) changes the stored
            ' database name.
            Assert.Equal(oldName, TORTERIO.OOC.My.Settings.OOCConfigDatabaseName)
            AnswerMsgBox(DialogResult.OK, texts)
            GridSet(acc, "OOC-KonfigDB", "<TORTERIOAcadAppsPath>\TORTERIOOoC\ConfigDB\OOC_Config_Copy.sqlite")
            ' The valid copy is accepted, but it still shows a box, which asks for the settings to
            ' be saved as defaults.
            Assert.Equal(3, texts.Count)
            Assert.Contains("ist keine Datenbank", texts(0))
            Assert.Contains("existiert nicht", texts(1))
            Assert.StartsWith("Bitte Einstellungen als Vorgabe speichern", texts(2))
            ' The palette's connection now points at the copy, and a non-zero theme count shows
            ' that it reads real config data.
            Dim conn = Props.DBConn_Config
            Assert.NotNull(conn)
            Assert.Contains("OOC_Config_Copy.sqlite", conn.ConnectionString)
            Assert.True(CInt(conn.ExecuteScalar("SELECT COUNT(*) FROM OOCTheme")) > 0)
        Finally
            TORTERIO.OOC.My.Settings.OOCConfigDatabaseName = oldName
        End Try
    End Sub

    <Fact>
    Public Sub SaveAsDefaults_KeepsTheSettingsForTheNextRead()
        Dim old = TORTERIO.OOC.My.Settings.TempLayer_Name
        Try
            ' The value carries surrounding spaces; after saving and reloading it comes back
            ' without them.
            GridSet(SelectCategory("allgemein"), "HilfsLayer-Name", "  P_TEST_HELP ")
            ' The save button writes to the persisted store. The in-memory change that follows is
            ' thrown away by Reload, which reads that store again, so the assertion sees only what
            ' was saved.
            Props.CMD_SettingsSave.PerformClick()
            TORTERIO.OOC.My.Settings.TempLayer_Name = "changed in memory"
            TORTERIO.OOC.My.Settings.Reload()
            Assert.Equal("P_TEST_HELP", TORTERIO.OOC.My.Settings.TempLayer_Name)
        Finally
            TORTERIO.OOC.My.Settings.TempLayer_Name = old
            ' Save is needed here as well, because the button changed the persisted store, not
            ' only memory.
            TORTERIO.OOC.My.Settings.Save()
        End Try
    End Sub

    <Fact>
    Public Sub ExportAndImport_WriteTheSettingsToXml_AndReadThemBack()
        Dim dir = Path.Combine(OOCSession.AppsPath, "xml")
        Directory.CreateDirectory(dir)
        Dim xmlFile = Path.Combine(dir, "settings.xml")
        ' An old export is deleted so that the assertions can only read the file written by this
        ' run.
        If File.Exists(xmlFile) Then File.Delete(xmlFile)
        Dim oldLayer = TORTERIO.OOC.My.Settings.TempLayer_Name
        Dim oldFactor = TORTERIO.OOC.My.Settings.AreaBal_Factor
        Dim oldColor = TORTERIO.OOC.My.Settings.TempLayer_Color
        Dim oldSymbols = TORTERIO.OOC.My.Settings.OOCSymbolDirNames
        Try
            TORTERIO.OOC.My.Settings.OOCSymbolDirNames = "<TORTERIOAcadAppsPath>\TORTERIOOoC\AcadSupport"
            TORTERIO.OOC.My.Settings.TempLayer_Name = "P_XML_HELP"
            TORTERIO.OOC.My.Settings.AreaBal_Factor = 0.5
            ' The file dialog answerer is armed before the click that opens the modal dialog.
            AnswerFileDialog(xmlFile)
            Props.CMD_ConfigExportToFile.PerformClick()
            Dim xml = File.ReadAllText(xmlFile)
            Assert.Contains("<TempLayer_Name>P_XML_HELP</TempLayer_Name>", xml)
            Assert.Contains("<AreaBal_Factor>0.5</AreaBal_Factor>", xml)
            ' The export remembers the directory chosen in the dialog.
            Assert.Equal(dir, TORTERIO.OOC.My.Settings.OOCConfigDirectory_XmlExport)

            ' edit the file: a new layer name and a colour the setter refuses
            File.WriteAllText(xmlFile, xml.Replace("P_XML_HELP", "P_IMPORTED").Replace("<TempLayer_Color>" & oldColor & "</TempLayer_Color>", "<TempLayer_Color>999</TempLayer_Color>"))
            ' After the export the factor is changed to 2, so getting 0.5 back proves that the
            ' import read the file.
            TORTERIO.OOC.My.Settings.AreaBal_Factor = 2
            ' The grid's object is kept so that a later check can show the import replaced it.
            Dim grid = SelectCategory("allgemein")
            Dim texts As New List(Of String)
            AnswerFileDialog(xmlFile)
            ' A repeating answerer catches every box the import raises; it is disposed right after
            ' the click returns.
            Dim answering = AnswerMsgBox(DialogResult.OK, texts, True)
            Props.CMD_ConfigImportFromFile.PerformClick()
            answering.Dispose()
            Assert.Equal("P_IMPORTED", TORTERIO.OOC.My.Settings.TempLayer_Name)
            Assert.Equal(0.5, TORTERIO.OOC.My.Settings.AreaBal_Factor)
            ' The colour 999 from the file is refused by the setter, so the old colour stays, and
            ' exactly one refusal message appears.
            Assert.Equal(oldColor, TORTERIO.OOC.My.Settings.TempLayer_Color)
            Assert.Equal("Farbindex muss zwischen 1 und 255 liegen", texts.Single())
            Assert.NotSame(grid, Props.PG_ConfigProperties.SelectedObject)
        Finally
            TORTERIO.OOC.My.Settings.TempLayer_Name = oldLayer
            TORTERIO.OOC.My.Settings.AreaBal_Factor = oldFactor
            TORTERIO.OOC.My.Settings.OOCSymbolDirNames = oldSymbols
            TORTERIO.OOC.My.Settings.Save()
        End Try
    End Sub

    ''' <summary>Edits a grid row as the user does: the value goes through the row's entry, which raises PropertyValueChanged.</summary>
    Private Shared Sub GridEdit(pg As PropertyGrid, label As String, value As Object)
        ' The walk starts from the selected item and climbs to the root, so that rows in every
        ' category can be found.
        Dim root As GridItem = pg.SelectedGridItem
        While root.Parent IsNot Nothing
            root = root.Parent
        End While
        Dim all As New List(Of GridItem)
        ' This recursive lambda lists every item depth-first, parents before children, category
        ' rows included. It calls itself through the captured variable, which is assigned before
        ' the first call.
        Dim walk As Action(Of GridItem) = Sub(g)
                                              all.Add(g)
                                              For Each c As GridItem In g.GridItems
                                                  walk(c)
                                              Next
                                          End Sub
        walk(root)
        ' When several rows share a label, the first one in depth-first order is edited.
        Dim item = all.First(Function(g) g.Label = label)
        Dim args As Object() = {value, Nothing}
        ' SetValue(Object, ByRef String) is looked up on the runtime type of the grid item. Invoke
        ' writes the ByRef error text back into args, and the returned Boolean reports success.
        Dim ok = CBool(item.GetType().GetMethod("SetValue", New Type() {GetType(Object), GetType(String).MakeByRefType()}).Invoke(item, args))
        ' On failure, the entry's error text becomes the assertion message.
        Assert.True(ok, CStr(args(1)))
    End Sub

    ''' <summary>
    ''' A separate connection reads the database file directly, so only what was actually written to
    ''' disk is seen; Using closes the connection after each query.
    ''' </summary>
    Private Shared Function ConfigDbScalar(sql As String) As Object
        Dim dbFile = Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "ConfigDB", "OOC_Config_RpOOE.sqlite")
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & dbFile & ";Version=3;")
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Closes the editor window, answering its question to save with Yes; returns the question.</summary>
    Private Shared Function CloseEditorSaving(f As F_OOCConfig) As String
        ' The Yes answerer is armed before Close, because closing with changes raises a modal
        ' question. SingleOrDefault returns Nothing when no question was asked.
        Dim texts As New List(Of String)
        AnswerMsgBox(DialogResult.Yes, texts)
        f.Close()
        Application.DoEvents()
        Return texts.SingleOrDefault()
    End Function

    <Fact>
    Public Sub ConfigEditor_SavesAnAddedThemeToTheConfigDb_AndReReadsTheConfigOnClose()
        OOCSession.Run("OOCConfigUiStart")
        ' Exactly one visible editor window must exist after the command.
        Dim f = Application.OpenForms.OfType(Of F_OOCConfig)().Single(Function(x) x.Visible)
        Dim uc = f.UC_OOCConfig
        Assert.True(uc.TREE_Config.Nodes.Count > 0)
        ' a number typed over an attribute definition's ID is set back, and nothing is saved under it
        uc.TREE_Config.SelectedNode = OOCSession.ObjectTreeNode(uc.TREE_Config.Nodes, 1001).Nodes.Cast(Of TreeNode).First(Function(n) TypeOf n.Tag Is TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute)
        Dim att = CType(uc.TREE_Config.SelectedNode.Tag, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectAttribute)
        ' The ID is kept so that after the edit the test can show the object put it back.
        Dim attID = att("ID")
        ' The grid accepts the edit, since GridEdit asserts success, but the object restores its
        ' original ID.
        GridEdit(uc.PG_Config, "ID", 4711)
        Assert.Equal(attID, att("ID"))
        ' Adding a theme selects the new node, so its tag is the new theme.
        uc.CMD_ThemeAdd.PerformClick()
        Dim theme = CType(uc.TREE_Config.SelectedNode.Tag, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme)
        GridEdit(uc.PG_Config, "Name", "Testthema J11")
        Assert.True(uc.ChangesNotSaved)
        uc.CMD_SaveAll.PerformClick()
        Assert.False(uc.ChangesNotSaved)
        ' The theme's ID is put straight into the SQL text to look up the saved row.
        Assert.Equal("Testthema J11", ConfigDbScalar("SELECT Name FROM OOCTheme WHERE ID = " & theme.ID))
        Assert.Null(ConfigDbScalar("SELECT Name FROM OOCObjectAttribute WHERE ID = 4711"))

        ' a renamed theme, closing answered with Abbrechen: the editor keeps the edit and the configuration
        Dim oldConfig = OOC_UiMain.OOCConfigData
        GridEdit(uc.PG_Config, "Name", "Testthema G9")
        AnswerMsgBox(DialogResult.Cancel)
        f.Close()
        Application.DoEvents()
        Assert.True(f.Visible)
        Assert.Same(oldConfig, OOC_UiMain.OOCConfigData)
        Assert.Same(oldConfig, uc.ConfigData)
        ' then an unsaved edit, closing: the question, Yes saves both, and the changed structure is read again
        GridEdit(uc.PG_Config, "Description", "vom Test")
        ' The close question covers both the name kept from the cancelled close and the new
        ' description, and Yes writes both of them.
        Assert.StartsWith("Änderungen nicht gesichert", CloseEditorSaving(f))
        Assert.Equal("vom Test", ConfigDbScalar("SELECT Description FROM OOCTheme WHERE ID = " & theme.ID))
        Assert.Equal("Testthema G9", ConfigDbScalar("SELECT Name FROM OOCTheme WHERE ID = " & theme.ID))
        ' A new configuration object shows that closing read the configuration again, and the new
        ' theme is in it.
        Assert.NotSame(oldConfig, OOC_UiMain.OOCConfigData)
        Assert.True(OOC_UiMain.OOCConfigData.OOCThemeColl.Contains(theme.ID.ToString))

        ' the button opens the editor again; the theme is deleted, saved on close and gone after the re-read
        Props.CMD_ConfigStart.PerformClick()
        ' The form is looked up again after the button opens the editor.
        f = Application.OpenForms.OfType(Of F_OOCConfig)().Single(Function(x) x.Visible)
        uc = f.UC_OOCConfig
        ' Only top-level nodes are searched, where the theme nodes are.
        Dim node = uc.TREE_Config.Nodes.Cast(Of TreeNode).First(Function(n) TypeOf n.Tag Is TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme AndAlso CType(n.Tag, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme).ID = theme.ID)
        uc.TREE_Config.SelectedNode = node
        ' hidden with an unsaved edit (answered NEIN), shown again by the button, edited and closed:
        ' the question offers Abbrechen again, and Abbrechen keeps the editor open
        GridEdit(uc.PG_Config, "Description", "versteckt")
        ' One list collects both questions: the first from hiding, the second from closing.
        Dim questions As New List(Of String)
        ' The No answer lets the hide go ahead without saving. The same form object is then shown
        ' again by the button.
        AnswerMsgBox(DialogResult.No, questions)
        f.Hide()
        Application.DoEvents()
        Assert.StartsWith("Änderungen nicht gesichert", questions.Single())
        Props.CMD_ConfigStart.PerformClick()
        Assert.True(f.Visible)
        GridEdit(uc.PG_Config, "Description", "wieder offen")
        AnswerMsgBox(DialogResult.Cancel, questions)
        f.Close()
        Application.DoEvents()
        ' The second question offers Abbrechen; answering Cancel keeps the form visible.
        Assert.Contains("(Abbrechen)", questions(1))
        Assert.True(f.Visible)
        ' Delete shows a box, which is answered Yes before the click.
        AnswerMsgBox(DialogResult.Yes)
        uc.CMD_ItemDelete.PerformClick()
        ' Saving on close removes the theme from the file and, after the re-read, from the
        ' configuration.
        Assert.StartsWith("Änderungen nicht gesichert", CloseEditorSaving(f))
        Assert.Null(ConfigDbScalar("SELECT Name FROM OOCTheme WHERE ID = " & theme.ID))
        Assert.False(OOC_UiMain.OOCConfigData.OOCThemeColl.Contains(theme.ID.ToString))
    End Sub

    ''' <summary>
    ''' Returns the text of the first attribute whose tag starts with tagStart, or Nothing if none
    ''' does. Each attribute is opened for read in the caller's transaction.
    ''' </summary>
    Private Shared Function AttText(tr As Transaction, br As BlockReference, tagStart As String) As String
        For Each id As ObjectId In br.AttributeCollection
            Dim ar = CType(tr.GetObject(id, OpenMode.ForRead), AttributeReference)
            If ar.Tag.StartsWith(tagStart) Then Return ar.TextString
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub Plot_MapSheets_WritesPlotFileAndWorldFile_AndLayoutsFromTheTemplate()
        Dim dir = Path.Combine(OOCSession.AppsPath, "plot")
        Directory.CreateDirectory(dir)
        Directory.CreateDirectory(Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "PlotDescriptions"))
        ' The drawing is saved as karte.dwg, and the output names are built from it: the plot file
        ' of sheet 12/34 is karte_1234.tif.
        Dim doc = OOCSession.NewDrawing()
        OOCSession.Run("SAVEAS", Path.Combine(dir, "karte.dwg"))
        Dim pl = OOCSession.Pline("100,100", "900,700")
        Dim hilf = Created(OOCSession.Run("LAYER", "HILFSLINIEN", "LINE", "200,200", "300,300", "LAYER", "0")).Single() ' on a layer the sheet leaves out of the plot
        Dim vorlage = Path.Combine(OOCSession.RepoRoot, "src", "AcadSupport", "OOCPlotVorlage.dwg")
        Dim sheet = Path.Combine(OOCSession.RepoRoot, "src", "AcadSupport", "OOCMappenblatt.dwg")
        ' The assertions below show what these arguments become in the output: the device line in
        ' the plot file, HILFS* keeping the HILFSLINIEN line out of the plot, and layouts named
        ' MBL plus the sheet number.
        OOCSession.Run("INSERT", sheet, "0,0", "", "", "12", "34", "TIFF Version 6 (uncompressed).pc3", "monochrome.ctb", "ISO A3 (420.00 x 297.00 mm)", "HILFS*", vorlage, "MBL")
        ' The second sheet, 13/34 at 1000,0, has no device, and only one raster file results. It
        ' still gets a layout, and it is the right-hand neighbour named in the first sheet's
        ' title.
        OOCSession.Run("INSERT", "OOCMappenblatt", "1000,0", "", "", "13", "34", "", "", "", "", vorlage, "MBL")
        ' a sheet without number: refused, the others are still made
        OOCSession.Run("INSERT", "OOCMappenblatt", "0,800", "", "", "", "", "", "", "", "", vorlage, "MBL")
        Dim st = TORTERIO.OOC.My.Settings
        ' The three plot switches are kept and restored in Finally, even when the plot throws.
        Dim old = {st.OOCMBPlot_TiffErrCorrectionOn, st.OOCMBPlot_DrawPlineInOverview, st.OOCMBPlot_DrawHatchInOverview}
        st.OOCMBPlot_TiffErrCorrectionOn = True
        st.OOCMBPlot_DrawPlineInOverview = True
        st.OOCMBPlot_DrawHatchInOverview = False
        Dim out As String
        Try
            out = OOCSession.Run("OOCPlot", "ALL")
        Finally
            st.OOCMBPlot_TiffErrCorrectionOn = old(0)
            st.OOCMBPlot_DrawPlineInOverview = old(1)
            st.OOCMBPlot_DrawHatchInOverview = old(2)
        End Try
        Assert.Contains("Keine Mappenblattnummer in Block", out)
        ' The sheet without a number is reported, while one raster file and two layouts are still
        ' made.
        Assert.Contains("RasterFiles:  1 / Layouts: 2 erzeugt", out)

        Dim plotFile = Path.Combine(dir, "karte_1234.tif")
        Dim plot = File.ReadAllText(plotFile)
        Assert.Contains("Device: TIFF Version 6 (uncompressed).pc3", plot)
        ' The plotted area runs from 0,0 to 1000,800.
        Assert.Contains("Area: (0,0)-(1000,800)", plot)
        Assert.Contains(pl & " LWPOLYLINE", plot)
        ' The handle followed by a space must not appear, which shows the line on the left-out
        ' layer is not in the plot.
        Assert.DoesNotContain(hilf & " ", plot)
        Dim tfw = File.ReadAllLines(Path.Combine(dir, "karte_1234.tfw"))
        ' A world file has six lines: x pixel size, two rotation terms, y pixel size, then the
        ' upper-left x and y.
        Assert.Equal(6, tfw.Length)
        ' 420 x 297 paper, 3 pixels cut off: 1000 units over 416 pixel steps, 800 over 293
        Assert.Equal(1000 / 416, Double.Parse(tfw(0), Globalization.CultureInfo.InvariantCulture), 9)
        ' The y pixel size is negative because image rows run downward: 800 units over 293 steps,
        ' about 2.7304 per pixel.
        Assert.Equal(-800 / 293, Double.Parse(tfw(3), Globalization.CultureInfo.InvariantCulture), 9)
        ' Only the presence of the second world file is checked.
        Assert.True(File.Exists(Path.Combine(dir, "karte_1234_3x3.tfw")))

        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim dict = CType(tr.GetObject(doc.Database.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            Dim centers As New List(Of String)
            Dim titles As New List(Of String)
            For Each name In {"MBL_1234", "MBL_1334"}
                Assert.True(dict.Contains(name), name)
                Dim lay = CType(tr.GetObject(dict.GetAt(name), OpenMode.ForRead), Layout)
                Dim ents = CType(tr.GetObject(lay.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Select(Function(i) tr.GetObject(i, OpenMode.ForRead)).ToList()
                ' The largest viewport in a layout is its paper-space viewport, so after skipping
                ' it the next largest is taken as the main view.
                Dim main = ents.OfType(Of Viewport).OrderByDescending(Function(v) v.Width * v.Height).Skip(1).First()
                ' Each centre is the middle of its sheet: 0..1000 by 0..800 gives 500,400, and the
                ' sheet at 1000,0 gives 1500,400.
                centers.Add(main.ViewCenter.X & "," & main.ViewCenter.Y)
                ' the main view outlined in the overview (scale 1:100 around 0,0 at paper 262,160), no hatch
                Dim outline = ents.OfType(Of Polyline).Single()
                Assert.Equal(st.OOCMBPlot_DrawPlineLayerName, outline.Layer)
                ' The outline must measure 94.5 square paper units, to six digits.
                Assert.Equal(10.5 * 9, outline.Area, 6)
                Assert.Empty(ents.OfType(Of Hatch))
                Dim kopf = ents.OfType(Of BlockReference).Single()
                ' The sheet label, the right neighbour and the lower-left corner are joined with |
                ' for one comparison per layout.
                titles.Add(AttText(tr, kopf, "OOCAUTO=Blatt") & "|" & AttText(tr, kopf, "OOCAUTO=rechts") & "|" & AttText(tr, kopf, "OOCAUTO=<<XMIN"))
            Next
            Assert.Equal({"500,400", "1500,400"}, centers)
            ' The second sheet has no right neighbour, so that field is empty, and its corner
            ' reads 1000 / 0.
            Assert.Equal({"Blatt 12/34|rechts: 13|0 / 0", "Blatt 13/34|rechts: |1000 / 0"}, titles)
        End Using
    End Sub

    <Fact>
    Public Sub PlotByBlock_WritesAPdfPerShaft_WithItsPhotosOnlyWhilePlotting()
        Dim dir = Path.Combine(OOCSession.AppsPath, "schacht")
        Directory.CreateDirectory(dir)
        Dim dwg = Path.Combine(dir, "netz.dwg")
        ' The template is copied as netz.dwg, so the drawing has the MBL layout and the PDFs are
        ' named netz_<ID>.PDF.
        File.Copy(Path.Combine(OOCSession.RepoRoot, "src", "AcadSupport", "OOCPlotVorlage.dwg"), dwg, True)
        OOCSession.Run("OPEN", dwg)
        Dim doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim jpgDir = Path.Combine(dir, "S12", "JPG_PROTOKOLL")
        ' Only S12 gets a photo folder with one JPEG; S13 has none.
        Directory.CreateDirectory(jpgDir)
        Using bmp As New Bitmap(40, 30)
            bmp.Save(Path.Combine(jpgDir, "foto1.JPG"), Imaging.ImageFormat.Jpeg)
        End Using
        Dim schacht = Path.Combine(OOCSession.RepoRoot, "src", "AcadSupport", "OOCSchacht.dwg")
        ' The handle of the new block reference is taken from the command output.
        Dim h1 = Text.RegularExpressions.Regex.Match(OOCSession.Run("INSERT", schacht, "100,100", "", "", "S12", "", "", ""), "INSERT (\w+) created").Groups(1).Value
        Dim h2 = Text.RegularExpressions.Regex.Match(OOCSession.Run("INSERT", "OOCSchacht", "300,100", "", "", "S13", "", "", ""), "INSERT (\w+) created").Groups(1).Value

        ' a layout the drawing lacks: refused, nothing plotted
        Dim out = OOCSession.Run("OOCPlotByBlock", h1, "ALL", "SCHACHTID", "Plan")
        Assert.Contains("Ein Layout mit dem Namen 'Plan' ist nicht in dieser Zeichnung definiert.", out)
        Assert.False(Directory.Exists(Path.Combine(dir, "PDF_DOKU")))
        ' the attribute name is remembered (Enter takes it); the layout name is matched ignoring case
        out = OOCSession.Run("OOCPlotByBlock", h1, "ALL", "", "mbl")
        For Each id In {"S12", "S13"}
            Dim pdf = File.ReadAllText(Path.Combine(dir, "PDF_DOKU", "netz_" & id & ".PDF"))
            Assert.Contains("Layout: MBL", pdf)
            Assert.Contains("Device: DWG To PDF.pc3", pdf)
        Next
        Assert.Equal("SCHACHTID", TORTERIO.OOC.My.Settings.OOCPlotByBlock_BlockAttributeSchachtID)
        ' Both answers are stored as settings; the layout name is kept exactly as typed, in lower
        ' case.
        Assert.Equal("mbl", TORTERIO.OOC.My.Settings.OOCPlotByBlock_LayoutName)

        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim ms = CType(tr.GetObject(CType(tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            Dim ents = ms.Cast(Of ObjectId).Where(Function(i) Not i.IsErased).Select(Function(i) tr.GetObject(i, OpenMode.ForRead)).ToList()
            ' No raster image is left in model space, so the photos were there only while
            ' plotting.
            Assert.Empty(ents.OfType(Of RasterImage))
            ' Sorting by X puts S12 (at 100,100) before S13 (at 300,100).
            Dim refs = ents.OfType(Of BlockReference).OrderBy(Function(b) b.Position.X).ToList()
            Assert.Equal("foto1.JPG", AttText(tr, refs(0), "IMG01_FILENAME"))
            Assert.Equal("", AttText(tr, refs(1), "IMG01_FILENAME"))
            Dim dict = CType(tr.GetObject(doc.Database.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            Dim lay = CType(tr.GetObject(dict.GetAt("MBL"), OpenMode.ForRead), Layout)
            Dim vps = CType(tr.GetObject(lay.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Select(Function(i) tr.GetObject(i, OpenMode.ForRead)).OfType(Of Viewport).ToList()
            ' The view of the MBL layout is left centred on the shaft inserted at 300,100.
            Assert.Equal(New Autodesk.AutoCAD.Geometry.Point2d(300, 100), vps(1).ViewCenter)
        End Using
        OOCSession.Run("CLOSE")
    End Sub

End Class
