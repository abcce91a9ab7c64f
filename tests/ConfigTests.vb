Imports System.IO
Imports CD = TORTERIO.OOC.OOCConfig.OOCConfigData
Imports Msg = TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>The rules of OOCConfigData, on copies of the session's databases made from the shipped SQL.</summary>
Public Class ConfigTests
    ''' <summary>Copies of the session's databases (sql run on the configuration copy): config, meta.</summary>
    Private Shared Function CopyDBs(Optional sql As String = Nothing) As String()
        ' OOCSession.Start() runs before AppsPath is read, because both the shipped ConfigDB
        ' folder and the new folder lie under it. Each call copies into a folder named with a
        ' fresh GUID in "N" form, so calls never share copies and the shipped databases are only
        ' read.
        OOCSession.Start()
        Dim src = Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "ConfigDB")
        Dim dir = Path.Combine(OOCSession.AppsPath, "ConfigTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' The array order is the contract the other helpers rely on: index 0 is the configuration
        ' database and index 1 is the meta database. The copy target lies in a new folder, so
        ' File.Copy without overwrite cannot meet an existing file.
        Dim files = {"OOC_Config_RpOOE.sqlite", "OOCConfigMeta.sqlite"}.Select(Function(f) Path.Combine(dir, f)).ToArray()
        For Each f In files
            File.Copy(Path.Combine(src, Path.GetFileName(f)), f)
        Next
        ' The optional SQL runs only on the configuration copy, before any configuration is read,
        ' so a test can add or change rows first. The connection is closed again before the paths
        ' are returned.
        If sql IsNot Nothing Then
            Dim c As New TORTERIO.ISHDBObject(files(0))
            c.Execute(sql)
            c.Close()
        End If
        Return files
    End Function

    ''' <summary>
    ''' The two connections go to the CD constructor in its order: configuration first, then meta.
    ''' </summary>
    Private Shared Function Read(files As String()) As CD
        Return New CD(New TORTERIO.ISHDBObject(files(0)), New TORTERIO.ISHDBObject(files(1)))
    End Function

    ''' <summary>
    ''' Collections are keyed by the ID as a string, so id 1001 is looked up as "1001".
    ''' </summary>
    Private Shared Function Obj(cfg As CD, id As Integer) As CD.OOCObject
        Return CType(cfg.OOCObjectColl(id.ToString), CD.OOCObject)
    End Function

    ''' <summary>
    ''' Attribute keys carry the prefix "TORTERIOKey_". For example, "Z_TEXT" is found under
    ''' "TORTERIOKey_Z_TEXT", the same key form the Contains check on object 1002 uses.
    ''' </summary>
    Private Shared Function Att(o As CD.OOCObject, name As String) As CD.OOCObjectAttribute
        Return CType(o.OOCAttributeColl()("TORTERIOKey_" & name), CD.OOCObjectAttribute)
    End Function

    <Fact>
    Public Sub Themes_Objects_Attributes_SubObjects_AreReadWithMetaTypesAndOwnOverGlobal()
        ' An own attribute named like a global one replaces it for that object only.
        Dim cfg = Read(CopyDBs("INSERT INTO OOCObjectAttribute (ID, ThemeVID, ObjectVID, Name, ValTypeVID, ValDefault, IsConstant, SortOrder) VALUES (99, 100, 1002, 'Z_TEXT', 1, 'GL', 1, 9)"))
        ' The inserted row gives object 1002 of theme 100 its own constant Z_TEXT with default
        ' "GL". The shipped data holds six themes.
        Assert.Equal(6, cfg.OOCThemeColl.Count)
        Dim widmung = CType(cfg.OOCThemeColl("100"), CD.OOCTheme)
        ' Theme 100 has theme type 3 and default object 1009. A NULL DefaultObjectVID reads back
        ' as -1, as theme 300 shows.
        Assert.Equal({3, 1009}, {widmung.DefThemeTypeVID, widmung.DefaultObjectVID})
        Assert.Equal("X_RA_FW_FLWI_G", widmung.OOCLayerName)
        Assert.Equal(-1, CType(cfg.OOCThemeColl("300"), CD.OOCTheme).DefaultObjectVID) ' NULL
        Dim w = Obj(cfg, 1001)
        ' The object refers to the same theme instance that OOCThemeColl holds, not to a copy.
        Assert.Same(widmung, w.OOCTheme)
        ' The expected order puts Z_INDEX, Z_TEXT and Z_TEXTLEGENDE ahead of the object's other
        ' four attributes. The tree with ShowAttributes labels Z_INDEX as a theme attribute.
        Assert.Equal({"Z_INDEX", "Z_TEXT", "Z_TEXTLEGENDE", "GeschossNr", "NutzungsUeberschreibung", "Bebauungsdichte", "Kategorie"},
                     w.OOCAttributeColl.Cast(Of CD.OOCObjectAttribute)().Select(Function(a) a("Name").ToString()).ToArray())
        ' ValType holds a .NET type name, so "System.Double" marks a numeric attribute.
        Assert.Equal("System.Double", Att(w, "Bebauungsdichte")("ValType").ToString())
        Assert.True(CBool(Att(w, "Kategorie")("IsConstant")))
        Dim gl = Obj(cfg, 1002)
        ' Bebauungsdichte belongs to object 1001 alone, so it does not appear on 1002. On 1002 the
        ' key of Z_TEXT now leads to the inserted own row, with default "GL" and the constant
        ' flag.
        Assert.False(gl.OOCAttributeColl.Contains("TORTERIOKey_Bebauungsdichte"))
        Assert.Equal("GL", Att(gl, "Z_TEXT")("ValDefault").ToString())
        Assert.True(CBool(Att(gl, "Z_TEXT")("IsConstant")))
        Assert.Equal(6, gl.OOCAttributeColl.Count)
        ' Sub-objects are copies holding their own attribute values.
        Dim misch = Obj(cfg, 1003)
        ' Object 1003 is composite. Its sub-objects come back in the order 1001 and 1002, and
        ' NotSame checks that they are separate instances, not the entries of OOCObjectColl.
        Assert.True(misch.HoldsSubObjectsSameTheme)
        Dim subs = misch.OOCSubObjects.Cast(Of CD.OOCObject)().ToList()
        Assert.Equal({1001, 1002}, subs.Select(Function(s) s.ID).ToArray())
        Assert.NotSame(w, subs(0))
        ' Every test calls myFinalize at its end on each configuration it read.
        cfg.myFinalize()
    End Sub

    <Fact>
    Public Sub DrawFuncProperties_TextNumbersBooleansDefaultsAndSubtypesFromMeta()
        ' "0,5" with a comma, "JA" as yes, a draw function whose definition the meta database lacks.
        Dim cfg = Read(CopyDBs("UPDATE OOCObjectDrawFuncProp SET PropValue = '0,5' WHERE DrawFuncVID = 5 AND PropName = 'Width';" &
                               "INSERT INTO OOCObjectDrawFuncProp VALUES (4, 'FillFromSubObjects', 'JA'), (4, 'EntExplode', 'nein');" &
                               "INSERT INTO OOCObjectDrawFunc (ID, ObjectVID, DispRepVID, DefDrawFuncVID, SortOrder) VALUES (98, 1002, 1, 999, 5)"))
        Dim gl = Obj(cfg, 1002)
        ' Draw functions are keyed by their ID as a string, like objects and themes.
        Dim df = Function(o As CD.OOCObject, id As Integer) CType(o.OOCDrawFuncColl()(id.ToString), CD.OOCObjectDrawFunc)
        ' "0,5" reads as 0.5, so a comma decimal separator is accepted. "JA" reads True, "nein"
        ' reads False, and the shipped "1" of draw function 6 on object 1003 also reads True.
        Assert.Equal(0.5, df(gl, 5).OOCDrawFuncPropsA.Width)
        Assert.True(df(gl, 4).OOCDrawFuncPropsA.FillFromSubObjects)
        Assert.False(df(gl, 4).OOCDrawFuncPropsA.EntExplode)
        Assert.True(df(Obj(cfg, 1003), 6).OOCDrawFuncPropsA.FillFromSubObjects) ' "1"
        ' Draw function 4 gets 2.0 from its stored row. Draw function 1 of object 1001 has no such
        ' row and falls back to 1.0.
        Assert.Equal(2.0, df(gl, 4).OOCDrawFuncPropsA.HatchPatternScale)
        ' Missing rows give the defaults.
        Dim fill = df(Obj(cfg, 1001), 1).OOCDrawFuncPropsA
        Assert.Equal(1.0, fill.HatchPatternScale)
        ' Defaults are not one fixed value per property. EntColor is 30 for the fill of object
        ' 1001 but 256 for draw function 31 of object 2001.
        Assert.Equal(CShort(30), fill.EntColor)
        Assert.Equal(CShort(256), df(Obj(cfg, 2001), 31).OOCDrawFuncPropsA.EntColor)
        ' Without a stored value, BlockScale is 1.0, as draw function 41 shows. Draw function 43
        ' keeps its stored 0.5.
        Assert.Equal(1.0, df(Obj(cfg, 3001), 41).OOCDrawFuncPropsA.BlockScale)
        Assert.Equal(0.5, df(Obj(cfg, 3001), 43).OOCDrawFuncPropsA.BlockScale)
        ' Subtypes from the definition the meta database names; the unknown one is left out.
        Assert.IsType(Of CD.OOCObjectDrawFuncProps_Hatch)(fill.OOCObjectDrawFunc.OOCDrawFuncPropsSubType)
        Assert.IsType(Of CD.OOCObjectDrawFuncProps_PLine)(df(gl, 5).OOCDrawFuncPropsSubType)
        Assert.IsType(Of CD.OOCObjectDrawFuncProps_BlockRef)(df(Obj(cfg, 3001), 40).OOCDrawFuncPropsSubType)
        ' Draw function 98 points at definition 999, which the meta database lacks, so it is not
        ' loaded. Object 1002 keeps four draw functions.
        Assert.False(gl.OOCDrawFuncColl.Contains("98"))
        Assert.Equal(4, gl.OOCDrawFuncColl.Count)
        cfg.myFinalize()
    End Sub

    <Fact>
    Public Sub DispRepsAndScales_ScaleOrderThemesAndExchangeFlag()
        Dim cfg = Read(CopyDBs())
        ' The five scales are expected in ascending order, read from the "DispScale" field.
        Assert.Equal({500.0, 1000.0, 2000.0, 5000.0, 10000.0}, cfg.OOCDispScaleColl.Cast(Of CD.OOCDispScale)().Select(Function(s) CDbl(s("DispScale"))).ToArray())
        Dim reps = cfg.OOCDispRepColl.Cast(Of CD.OOCDispRep)().ToList()
        Assert.Equal({"Standard", "Übersicht", "Shape-Austausch"}, reps.Select(Function(r) r.Name).ToArray())
        ' Each representation links to one scale row: "Standard" to 1000 and "Übersicht" to 5000.
        Assert.Equal(1000.0, CDbl(reps(0).OOCDispScale("DispScale")))
        Assert.Equal(5000.0, CDbl(reps(1).OOCDispScale("DispScale")))
        ' Only "Shape-Austausch" is flagged for exchange, and its theme list holds exactly themes
        ' 100 and 800000001, in that order.
        Assert.Equal({False, False, True}, reps.Select(Function(r) r.IsForExchange).ToArray())
        Assert.Equal({100, 800000001}, reps(2).OOCThemesColl.Cast(Of CD.OOCTheme)().Select(Function(t) t.ID).ToArray())
        ' A draw function's OOCDispRep is the same instance as the entry in OOCDispRepColl. Here
        ' draw function 9 of object 1001 uses "Übersicht".
        Assert.Same(reps(1), CType(Obj(cfg, 1001).OOCDrawFuncColl()("9"), CD.OOCObjectDrawFunc).OOCDispRep)
        cfg.myFinalize()
    End Sub

    <Fact>
    Public Sub Tree_NamesTagsAndTheShowOptions()
        Dim cfg = Read(CopyDBs())
        Using tv As New TreeView
            cfg.OOCObjectsToTree(tv.Nodes)
            ' Theme node names are "OOCTheme_" plus the ID. The expected order is not numeric
            ' (800000001 comes before 300), so it follows an order taken from the configuration,
            ' not from the IDs.
            Assert.Equal({"OOCTheme_100", "OOCTheme_400", "OOCTheme_800000001", "OOCTheme_300", "OOCTheme_9910200", "OOCTheme_500"},
                         tv.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Name).ToArray())
            Dim themeNode = tv.Nodes("OOCTheme_100")
            ' Theme nodes carry no Tag. Object nodes carry the configuration object itself, and
            ' the object points back to its node through Node.
            Assert.Null(themeNode.Tag)
            Assert.Equal({"Wohngebiet", "Grünland", "Mischgebiet (zusammengesetzt)", "Insel/Entwidmet"}, themeNode.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
            Dim objNode = themeNode.Nodes("OOCObject_1001")
            Assert.Same(Obj(cfg, 1001), objNode.Tag)
            Assert.Same(objNode, Obj(cfg, 1001).Node)
            ' A second tree with everything shown; the object keeps the node of the first tree.
            Dim all As New TreeView
            ' With every option on, object texts get " [ID]" appended, and attributes and draw
            ' functions become child nodes. The three representations sit under a separate
            ' top-level node named "OOCDispReps".
            cfg.OOCObjectsToTree(all.Nodes, ShowIDs:=True, ShowAttributes:=True, ShowDrawFuncs:=True, ShowDispReps:=True)
            Dim obj2 = all.Nodes("OOCTheme_100").Nodes("OOCObject_1001")
            Assert.Equal("Wohngebiet [1001]", obj2.Text)
            ' A theme attribute is marked "(Thema)" and an own attribute is not. A draw function
            ' shows its definition name, its representation and its ID.
            Assert.Equal("Attribut: Z_INDEX (Thema)", obj2.Nodes("OOCAttribute_1").Text)
            Assert.Equal("Attribut: Bebauungsdichte", obj2.Nodes("OOCAttribute_6").Text)
            Assert.Equal("Zeichenfunktion: FillSingle / Standard [1]", obj2.Nodes("OOCDrawFunc_1").Text)
            Assert.Equal(3, all.Nodes("OOCDispReps").Nodes.Count)
            ' Filling a second tree does not move Node: it still points at the node of the first
            ' tree.
            Assert.Same(objNode, Obj(cfg, 1001).Node)
            ' The second tree is outside the Using block, so it is disposed explicitly.
            all.Dispose()
        End Using
        cfg.myFinalize()
    End Sub

    <Fact>
    Public Sub Edit_AddRenameRemoveSave_ReadsBackFromTheDatabase()
        ' The file paths are kept so that the same copies can be read again after saving.
        Dim files = CopyDBs()
        Dim cfg = Read(files)
        Dim theme = cfg.addTheme()
        theme.Name = "O'Brien; DROP TABLE OOCTheme" ' parameterised: stored as typed
        Dim o = cfg.addObject(theme)
        o.Name = "Neu's Objekt"
        ' The new attribute is filled field by field. rekeyAttributes comes after the name is set,
        ' and after saving the attribute is found under "TORTERIOKey_Dicke".
        Dim a = cfg.addAttribute(o)
        a("Name") = "Dicke"
        a("ValType") = "System.Double"
        ' The default stays the text "1,5", comma included, as the read-back shows.
        a("ValDefault") = "1,5"
        cfg.rekeyAttributes(o)
        ' Only Width and FillFromSubObjects are set. The reload shows that the new draw function
        ' got the PLine definition.
        Dim d = cfg.addDrawFunc(o)
        d.OOCDrawFuncPropsA.Width = 0.25
        d.OOCDrawFuncPropsA.FillFromSubObjects = True
        Obj(cfg, 1001).Description = "geändert"
        ' removeItem fills the deleted list, and the same list must go to saveChanges so that the
        ' removal reaches the database.
        Dim deleted As New List(Of Object)
        Assert.True(cfg.removeItem(Obj(cfg, 1002), Nothing, deleted))
        ' myFinalize runs before the files are read again, so the second configuration starts from
        ' the saved database alone.
        Assert.True(cfg.saveChanges(deleted))
        cfg.myFinalize()

        Dim back = Read(files)
        Dim t2 = CType(back.OOCThemeColl(theme.ID.ToString), CD.OOCTheme)
        Assert.Equal("O'Brien; DROP TABLE OOCTheme", t2.Name)
        ' Six shipped themes plus the added one give 7.
        Assert.Equal(7, back.OOCThemeColl.Count)
        Dim o2 = Obj(back, o.ID)
        Assert.Equal({"Neu's Objekt", t2.Name}, {o2.Name, o2.OOCTheme.Name})
        Assert.Equal({"System.Double", "1,5"}, {Att(o2, "Dicke")("ValType").ToString(), Att(o2, "Dicke")("ValDefault").ToString()})
        Dim d2 = o2.OOCDrawFuncColl.Cast(Of CD.OOCObjectDrawFunc)().Single()
        Assert.Equal("PLine", d2.DefDrawFuncName)
        Assert.Equal(0.25, d2.OOCDrawFuncPropsA.Width)
        Assert.True(d2.OOCDrawFuncPropsA.FillFromSubObjects)
        ' Adding a theme also linked it to the first display representation, and that link
        ' survived the save.
        Assert.Contains(t2, back.OOCDispRepColl.Cast(Of CD.OOCDispRep)().First().OOCThemesColl.Cast(Of CD.OOCTheme)())
        Assert.Equal("geändert", Obj(back, 1001).Description)
        Assert.False(back.OOCObjectColl.Contains("1002"))
        ' Removing object 1002 also removed it from the sub-objects of 1003, leaving only 1001.
        Assert.Equal({1001}, Obj(back, 1003).OOCSubObjects.Cast(Of CD.OOCObject)().Select(Function(s) s.ID).ToArray())
        back.myFinalize()
    End Sub

    <Fact>
    Public Sub MissingOrBrokenDatabase_GivesAMessageNotACrash()
        Dim files = CopyDBs()
        ' No connection at all.
        Dim id0 = Msg.MessagesLastID()
        ' With both connections Nothing the constructor reports an error instead of throwing. The
        ' collections exist and are empty.
        Dim none As New CD(Nothing, Nothing)
        Assert.True(Msg.MessagesErrOccured(id0))
        Assert.Equal(0, none.OOCThemeColl.Count)
        ' A configuration file without the tables: what the meta database holds stays usable.
        Dim broken = Path.Combine(Path.GetDirectoryName(files(0)), "broken.sqlite")
        ' A zero-byte file opens as a database without tables. The meta copy is intact, so
        ' definitions such as PLine still load.
        File.WriteAllBytes(broken, New Byte() {})
        Dim id1 = Msg.MessagesLastID()
        Dim cfg As New CD(New TORTERIO.ISHDBObject(broken), New TORTERIO.ISHDBObject(files(1)))
        Assert.True(Msg.MessagesErrOccured(id1))
        Assert.Equal(0, cfg.OOCObjectColl.Count)
        Assert.NotNull(cfg.getDefDrawFuncByName("PLine"))
        cfg.myFinalize()
        ' Saving into a closed database reports and returns False.
        cfg = Read(files)
        cfg.addTheme()
        ' A theme is pending when the configuration connection is closed, so saveChanges must
        ' write and cannot. It returns False and records an error.
        cfg.DBConn_Config.Close()
        Dim id2 = Msg.MessagesLastID()
        Assert.False(cfg.saveChanges(New List(Of Object)))
        Assert.True(Msg.MessagesErrOccured(id2))
        cfg.myFinalize()
    End Sub
End Class
