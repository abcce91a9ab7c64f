Imports TORTERIO.TORTERIOTools

Namespace OOCConfig
    ''' <summary>
    ''' The OOC configuration, read once through two connections: the configuration database
    ''' (themes, objects, attribute definitions, sub-objects, display representations and scales,
    ''' draw functions and their properties) and the meta database (value types and the
    ''' definitions of the draw functions). All collections are keyed by the item's ID as text.
    ''' Reading errors are reported through TORTERIOMessaging; what could be read stays usable.
    ''' </summary>
    Partial Public Class OOCConfigData

        ''' <summary>
        ''' Both connections may be the same object, which is why myFinalize closes the meta
        ''' connection only when it differs from this one. They are stored before the null checks
        ''' run, so the properties return exactly what was passed in.
        ''' </summary>
        Private pDBConn_Config As ISHDBObject
        Private pDBConn_Meta As ISHDBObject

        ''' <summary>
        ''' Every collection starts empty rather than Nothing, so the properties stay usable even
        ''' when the constructor fails before reading anything. readMeta and readConfig replace them
        ''' with freshly filled ones.
        ''' </summary>
        Private pOOCThemeColl As New Collection
        Private pOOCObjectColl As New Collection
        Private pOOCDispRepColl As New Collection
        Private pOOCDispScaleColl As New Collection
        Private pDefDrawFuncColl As New Collection
        Private pDefThemeTypeColl As New Collection
        ''' <summary>
        ''' Meta value types: ID to .NET type name.
        ''' </summary>
        Private pValTypes As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' The meta database must be read before the configuration. fillObjectDrawFuncs looks
        ''' definitions up in pDefDrawFuncColl, and getValTypeName resolves attribute value types
        ''' from pValTypes.
        ''' </summary>
        Public Sub New(DBConn_Config As ISHDBObject, DBConn_Meta As ISHDBObject)
            pDBConn_Config = DBConn_Config
            pDBConn_Meta = DBConn_Meta
            Try
                ' The null checks sit inside the Try, so a missing connection is reported as a
                ' message instead of reaching the caller. The object is then left with empty
                ' collections.
                If pDBConn_Config Is Nothing Then Throw New ArgumentNullException("DBConn_Config")
                If pDBConn_Meta Is Nothing Then Throw New ArgumentNullException("DBConn_Meta")
                readMeta()
                readConfig()
            Catch ex As Exception
                ' Any failure, such as a failing query or a duplicate key on Collection.Add, stops
                ' the reading at that point. Collections assigned before the failure keep their
                ' rows, and the one being filled holds the items added so far.
                TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der OOC-Konfiguration: " & ex.Message, ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End Try
        End Sub

#Region "Properties"
        Public ReadOnly Property DBConn_Config As ISHDBObject
            Get
                Return pDBConn_Config
            End Get
        End Property
        Public ReadOnly Property DBConn_Meta As ISHDBObject
            Get
                Return pDBConn_Meta
            End Get
        End Property
        ''' <summary>
        ''' OOCTheme items keyed by ID.
        ''' </summary>
        Public ReadOnly Property OOCThemeColl As Collection
            Get
                Return pOOCThemeColl
            End Get
        End Property
        ''' <summary>
        ''' OOCObject items keyed by ID.
        ''' </summary>
        Public ReadOnly Property OOCObjectColl As Collection
            Get
                Return pOOCObjectColl
            End Get
        End Property
        ''' <summary>
        ''' OOCDispRep items keyed by ID.
        ''' </summary>
        Public ReadOnly Property OOCDispRepColl As Collection
            Get
                Return pOOCDispRepColl
            End Get
        End Property
        ''' <summary>
        ''' OOCDispScale items keyed by ID, ordered by scale.
        ''' </summary>
        Public ReadOnly Property OOCDispScaleColl As Collection
            Get
                Return pOOCDispScaleColl
            End Get
        End Property
        ''' <summary>
        ''' Theme types (OOCDefThemeType) of the meta database keyed by ID.
        ''' </summary>
        Friend ReadOnly Property DefThemeTypeColl As Collection
            Get
                Return pDefThemeTypeColl
            End Get
        End Property
        ''' <summary>
        ''' Draw function definitions (OOCDefDrawFunc) of the meta database keyed by ID.
        ''' </summary>
        Friend ReadOnly Property DefDrawFuncColl As Collection
            Get
                Return pDefDrawFuncColl
            End Get
        End Property
#End Region

#Region "Reading"
        ''' <summary>
        ''' Gives DefaultValue when the column is absent, NULL or blank text. Other text goes
        ''' through Val, which reads the leading number: "12abc" gives 12 and "abc" gives 0, not the
        ''' default. Non-text values are converted by Convert.ToInt32.
        ''' </summary>
        Private Shared Function rowInt(Row As DataRow, Column As String, DefaultValue As Integer) As Integer
            If Not Row.Table.Columns.Contains(Column) OrElse Row.IsNull(Column) Then Return DefaultValue
            Dim tVal As Object = Row(Column)
            If TypeOf tVal Is String Then
                If CStr(tVal).Trim.Length = 0 Then Return DefaultValue
                Return CInt(Val(CStr(tVal)))
            End If
            Return Convert.ToInt32(tVal)
        End Function
        Private Shared Function rowStr(Row As DataRow, Column As String) As String
            ' Uses the invariant culture, so a numeric column is rendered with "." as the decimal
            ' separator whatever the machine's culture is.
            If Not Row.Table.Columns.Contains(Column) OrElse Row.IsNull(Column) Then Return ""
            Return Convert.ToString(Row(Column), Globalization.CultureInfo.InvariantCulture)
        End Function
        ''' <summary>
        ''' A real Boolean column is taken as it is. Anything else is turned into text and checked
        ''' by isTrueText, so an integer -1 or 1 gives True, 0 gives False, and absent or NULL gives
        ''' False.
        ''' </summary>
        Private Shared Function rowBool(Row As DataRow, Column As String) As Boolean
            If Not Row.Table.Columns.Contains(Column) OrElse Row.IsNull(Column) Then Return False
            Dim tVal As Object = Row(Column)
            If TypeOf tVal Is Boolean Then Return CBool(tVal)
            Return isTrueText(Convert.ToString(tVal, Globalization.CultureInfo.InvariantCulture))
        End Function
        ''' <summary>
        ''' True for the texts the configuration stores for yes: 1, -1, TRUE, JA, YES, WAHR (any case, blanks around).
        ''' </summary>
        Private Shared Function isTrueText(Text As String) As Boolean
            ' The comparison uses ToUpperInvariant, so "ja", "Ja" and "JA" all match regardless of
            ' the current culture.
            Select Case Text.Trim.ToUpperInvariant
                Case "1", "-1", "TRUE", "JA", "YES", "WAHR"
                    Return True
                Case Else
                    Return False
            End Select
        End Function
        ''' <summary>
        ''' Text values have commas turned into points before an invariant parse, so "1,5" gives
        ''' 1.5. "1.000,5" becomes "1.000.5", fails to parse and leaves tRes at 0. Absent or NULL
        ''' columns also give 0.
        ''' </summary>
        Private Shared Function rowDbl(Row As DataRow, Column As String) As Double
            If Not Row.Table.Columns.Contains(Column) OrElse Row.IsNull(Column) Then Return 0
            Dim tVal As Object = Row(Column)
            If TypeOf tVal Is String Then
                Dim tRes As Double
                Double.TryParse(CStr(tVal).Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tRes)
                Return tRes
            End If
            Return Convert.ToDouble(tVal)
        End Function

        Private Sub readMeta()
            pValTypes.Clear()
            ' The dictionary indexer is assigned rather than Add being called, so a duplicate ID
            ' overwrites the earlier type instead of throwing. A row with a NULL ID is stored
            ' under -1.
            For Each tRow As DataRow In pDBConn_Meta.GetDataTable("SELECT ID, Name, NetType FROM OOCMetaValType").Rows
                pValTypes(rowInt(tRow, "ID", -1)) = rowStr(tRow, "NetType")
            Next
            ' Theme types and draw function definitions are keyed by the item's "ID" entry as
            ' text. A duplicate ID makes Collection.Add throw, which ends the whole read in the
            ' constructor.
            pDefThemeTypeColl = New Collection
            For Each tRow As DataRow In pDBConn_Meta.GetDataTable("SELECT ID, Name, Description FROM OOCMetaThemeType ORDER BY ID").Rows
                Dim tType As New OOCDefThemeType(rowInt(tRow, "ID", -1), rowStr(tRow, "Name"), rowStr(tRow, "Description"))
                pDefThemeTypeColl.Add(tType, tType("ID").ToString)
            Next
            pDefDrawFuncColl = New Collection
            For Each tRow As DataRow In pDBConn_Meta.GetDataTable("SELECT ID, Name, Description, PropsSubType FROM OOCMetaDefDrawFunc ORDER BY ID").Rows
                Dim tDef As New OOCDefDrawFunc(rowInt(tRow, "ID", -1), rowStr(tRow, "Name"), rowStr(tRow, "Description"), rowStr(tRow, "PropsSubType"))
                pDefDrawFuncColl.Add(tDef, tDef("ID").ToString)
            Next
        End Sub

        ''' <summary>
        ''' Scales are read first because each display representation is checked against them.
        ''' Objects come after the themes and after the meta draw function definitions that their
        ''' draw functions need. Sub-objects come last.
        ''' </summary>
        Private Sub readConfig()
            pOOCDispScaleColl = New Collection
            ' The ORDER BY makes iterating the collection yield scales in ascending DispScale,
            ' with ties broken by ID.
            For Each tRow As DataRow In pDBConn_Config.GetDataTable("SELECT ID, DispScale, Name FROM OOCDispScale ORDER BY DispScale, ID").Rows
                Dim tScale As New OOCDispScale(rowInt(tRow, "ID", -1), rowDbl(tRow, "DispScale"), rowStr(tRow, "Name"))
                pOOCDispScaleColl.Add(tScale, tScale("ID").ToString)
            Next

            pOOCThemeColl = New Collection
            For Each tRow As DataRow In pDBConn_Config.GetDataTable("SELECT ID, Name, Description, DefThemeTypeVID, DefaultObjectVID, OOCLayerName, SortOrder FROM OOCTheme ORDER BY SortOrder, ID").Rows
                ' A NULL or missing DefThemeTypeVID falls back to OOCThemeType.Area, and a missing
                ' DefaultObjectVID becomes -1.
                Dim tTheme As New OOCTheme(Me, rowInt(tRow, "ID", -1), rowStr(tRow, "Name"), rowStr(tRow, "Description"),
                                           rowInt(tRow, "DefThemeTypeVID", OOCThemeType.Area), rowInt(tRow, "DefaultObjectVID", -1), rowStr(tRow, "OOCLayerName"))
                ' The collection's order comes from the query's ORDER BY. pSortOrder is only
                ' stored for later sorting, such as in getObjectsOfTheme.
                tTheme.pSortOrder = rowInt(tRow, "SortOrder", 0)
                pOOCThemeColl.Add(tTheme, tTheme.ID.ToString)
            Next

            pOOCDispRepColl = New Collection
            For Each tRow As DataRow In pDBConn_Config.GetDataTable("SELECT ID, Name, Description, DispScaleVID, IsForExchange, SortOrder FROM OOCDispRep ORDER BY SortOrder, ID").Rows
                Dim tDispRep As New OOCDispRep(Me, rowInt(tRow, "ID", -1), rowStr(tRow, "Name"), rowStr(tRow, "Description"), rowInt(tRow, "DispScaleVID", -1), rowBool(tRow, "IsForExchange"))
                tDispRep.pSortOrder = rowInt(tRow, "SortOrder", 0)
                ' An unknown scale only produces a warning; the representation is still added. A
                ' NULL DispScaleVID becomes -1, which normally matches no scale key and so is
                ' reported too.
                If Not pOOCDispScaleColl.Contains(tDispRep.DispScaleVID.ToString) Then
                    TORTERIOMessaging.MessageAdd2("Darstellung " & tDispRep.ID & " '" & tDispRep.Name & "': Maßstab " & tDispRep.DispScaleVID & " unbekannt", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                End If
                ' This runs one query per display representation to fill its theme ID list before
                ' the representation is stored.
                readDispRepThemes(tDispRep)
                pOOCDispRepColl.Add(tDispRep, tDispRep.ID.ToString)
            Next

            ' Attributes, draw functions and their properties are read in one query each and
            ' handed to the objects.
            Dim tAttTable As DataTable = pDBConn_Config.GetDataTable(SqlAttributes & SqlAttributesOrder)
            ' Theme-wide attributes are the rows without an ObjectVID, grouped by ThemeVID. A row
            ' whose ThemeVID is NULL lands under -1 and reaches no object unless an object's
            ' ThemeVID is also -1.
            Dim tAttGlobal As New Dictionary(Of Integer, List(Of DataRow))
            For Each tRow As DataRow In tAttTable.Rows
                If Not tRow.IsNull("ObjectVID") Then Continue For
                Dim tThemeID As Integer = rowInt(tRow, "ThemeVID", -1)
                If Not tAttGlobal.ContainsKey(tThemeID) Then tAttGlobal(tThemeID) = New List(Of DataRow)
                tAttGlobal(tThemeID).Add(tRow)
            Next
            ' groupRows skips NULL ObjectVID values, so tAttOwn holds exactly the rows that
            ' tAttGlobal left out. Each attribute row ends up in one of the two maps.
            Dim tAttOwn As Dictionary(Of Integer, List(Of DataRow)) = groupRows(tAttTable, "ObjectVID")
            Dim tDrawFuncs As Dictionary(Of Integer, List(Of DataRow)) = groupRows(pDBConn_Config.GetDataTable(SqlDrawFuncs & SqlDrawFuncsOrder), "ObjectVID")
            ' All draw function properties are read in one unfiltered query and matched to draw
            ' functions by DrawFuncVID in fillObjectDrawFuncs. This avoids one query per object.
            Dim tProps As Dictionary(Of Integer, List(Of DataRow)) = groupRows(pDBConn_Config.GetDataTable(SqlDrawFuncProps), "DrawFuncVID")

            pOOCObjectColl = New Collection
            For Each tRow As DataRow In pDBConn_Config.GetDataTable("SELECT ID, ThemeVID, Name, Description, HoldsSubObjectsSameTheme, HoldsSubObjectsOtherThemes, SortOrder FROM OOCObject ORDER BY ThemeVID, SortOrder, ID").Rows
                Dim tObj As New OOCObject(Me, rowInt(tRow, "ID", -1), rowInt(tRow, "ThemeVID", -1), rowStr(tRow, "Name"), rowStr(tRow, "Description"),
                                          rowBool(tRow, "HoldsSubObjectsSameTheme"), rowBool(tRow, "HoldsSubObjectsOtherThemes"))
                tObj.pSortOrder = rowInt(tRow, "SortOrder", 0)
                ' An object whose OOCTheme is Nothing is reported but still filled and added. It
                ' will not show in OOCObjectsToTree, which lists objects only under existing
                ' themes.
                If tObj.OOCTheme Is Nothing Then
                    TORTERIOMessaging.MessageAdd2("OOCObject " & tObj.ID & " '" & tObj.Name & "': Thema " & tObj.ThemeVID & " unbekannt", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                End If
                ' Global rows come first so that an own attribute of the same name replaces the
                ' global one. For example, a theme-wide attribute with ID 10 and an own attribute
                ' with ID 25, both named "Farbe", leave only ID 25 on the object.
                fillObjectAttributes(tObj, rowsOf(tAttGlobal, tObj.ThemeVID).Concat(rowsOf(tAttOwn, tObj.ID)))
                fillObjectDrawFuncs(tObj, rowsOf(tDrawFuncs, tObj.ID), tProps)
                ' A duplicate object ID makes Add throw and ends the read. The sub-objects are
                ' then never read.
                pOOCObjectColl.Add(tObj, tObj.ID.ToString)
            Next

            ' Sub-objects refer to other objects, so they are read once all objects exist. Each
            ' entry is a copy holding its own attribute values.
            readSubObjects()
        End Sub

        Private Sub readSubObjects()
            For Each tObj As OOCObject In pOOCObjectColl
                ' Resetting first means a repeated call rebuilds the lists instead of appending to
                ' them. An object without valid sub-object rows keeps Nothing, not an empty
                ' collection.
                tObj.OOCSubObjects = Nothing
            Next
            For Each tRow As DataRow In pDBConn_Config.GetDataTable("SELECT ObjectVID, SubObjectVID FROM OOCSubObject ORDER BY ObjectVID, SortOrder, ID").Rows
                Dim tObjID As String = rowInt(tRow, "ObjectVID", -1).ToString
                Dim tSubID As String = rowInt(tRow, "SubObjectVID", -1).ToString
                ' Both IDs must name loaded objects, and an object may not list itself. Rows that
                ' fail these checks, including rows with NULL IDs that become "-1", are only
                ' reported.
                If pOOCObjectColl.Contains(tObjID) AndAlso pOOCObjectColl.Contains(tSubID) AndAlso tObjID <> tSubID Then
                    Dim tObj As OOCObject = CType(pOOCObjectColl(tObjID), OOCObject)
                    If tObj.OOCSubObjects Is Nothing Then tObj.OOCSubObjects = New Collection
                    ' The entry is added without a key, so the same sub-object may appear more
                    ' than once under one parent. Entries keep the query order of SortOrder, ID.
                    tObj.OOCSubObjects.Add(CType(pOOCObjectColl(tSubID), OOCObject).Clone)
                Else
                    TORTERIOMessaging.MessageAdd2("Unterobjekt " & tSubID & " von OOCObject " & tObjID & " ungültig", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears the list first, so calling this again for a representation replaces its theme IDs
        ''' rather than duplicating them.
        ''' </summary>
        Friend Sub readDispRepThemes(DispRep As OOCDispRep)
            DispRep.pThemeIDs.Clear()
            For Each tRow As DataRow In pDBConn_Config.GetDataTable("SELECT ThemeVID FROM OOCDispRepTheme WHERE DispRepVID = @p0 ORDER BY ThemeVID", DispRep.ID).Rows
                DispRep.pThemeIDs.Add(rowInt(tRow, "ThemeVID", -1))
            Next
        End Sub

        ''' <summary>
        ''' The trailing space lets a WHERE clause be appended directly, and the order clause starts
        ''' with a space for the same reason.
        ''' </summary>
        Private Const SqlAttributes As String = "SELECT ID, ThemeVID, ObjectVID, Name, Description, ValTypeVID, ValDefault, ValList, IsConstant, SortOrder FROM OOCObjectAttribute "
        ''' <summary>
        ''' The CASE puts rows with a NULL ObjectVID before object-specific ones. This matters in
        ''' readObjectAttributes, where a single query returns both kinds and the own rows must come
        ''' last to win in fillObjectAttributes.
        ''' </summary>
        Private Const SqlAttributesOrder As String = " ORDER BY CASE WHEN ObjectVID IS NULL THEN 0 ELSE 1 END, SortOrder, ID"
        Private Const SqlDrawFuncs As String = "SELECT ID, ObjectVID, DispRepVID, DefDrawFuncVID, Description, IsNeighbourDepending, GridTxt, IsErased, SortOrder FROM OOCObjectDrawFunc "
        Private Const SqlDrawFuncsOrder As String = " ORDER BY SortOrder, ID"
        ''' <summary>
        ''' There is no ORDER BY here, so properties are loaded in whatever order the database
        ''' returns them.
        ''' </summary>
        Private Const SqlDrawFuncProps As String = "SELECT DrawFuncVID, PropName, PropValue FROM OOCObjectDrawFuncProp "

        ''' <summary>
        ''' The rows of Table grouped by the integer column Column (rows where it is NULL are
        ''' left out); the order of the rows is kept.
        ''' </summary>
        Private Shared Function groupRows(Table As DataTable, Column As String) As Dictionary(Of Integer, List(Of DataRow))
            ' Rows are appended in table order, so each group keeps the order the query produced.
            ' Keys come from rowInt, so a text value such as "abc" is grouped under 0.
            Dim tGroups As New Dictionary(Of Integer, List(Of DataRow))
            For Each tRow As DataRow In Table.Rows
                If tRow.IsNull(Column) Then Continue For
                Dim tKey As Integer = rowInt(tRow, Column, -1)
                If Not tGroups.ContainsKey(tKey) Then tGroups(tKey) = New List(Of DataRow)
                tGroups(tKey).Add(tRow)
            Next
            Return tGroups
        End Function
        Private Shared Function rowsOf(Groups As Dictionary(Of Integer, List(Of DataRow)), Key As Integer) As List(Of DataRow)
            ' Returns the stored list itself, not a copy, so callers must only read it. A missing
            ' key gives a new empty list, so callers need no existence check.
            If Groups.ContainsKey(Key) Then Return Groups(Key)
            Return New List(Of DataRow)
        End Function

        ''' <summary>
        ''' Reads the attribute definitions of one object: the theme's global attributes (no
        ''' ObjectVID) first, then the object's own.
        ''' </summary>
        Friend Sub readObjectAttributes(OOCObject As OOCObject)
            ' @p0 is the object ID and @p1 its theme ID, in the order the arguments are passed.
            Dim tTable As DataTable = pDBConn_Config.GetDataTable(SqlAttributes & "WHERE ObjectVID = @p0 OR (ObjectVID IS NULL AND ThemeVID = @p1)" & SqlAttributesOrder, OOCObject.ID, OOCObject.ThemeVID)
            fillObjectAttributes(OOCObject, tTable.Rows.Cast(Of DataRow))
        End Sub
        ''' <summary>
        ''' Builds the object's attribute collection from Rows (each object gets its own
        ''' instances, so values can differ per object); an own attribute with the name of a
        ''' global one replaces it.
        ''' </summary>
        Private Sub fillObjectAttributes(OOCObject As OOCObject, Rows As IEnumerable(Of DataRow))
            ' The collection is built separately and assigned only at the end. If reading fails
            ' partway, the object keeps its previous attributes.
            Dim tColl As New Collection
            For Each tRow As DataRow In Rows
                Dim tName As String = rowStr(tRow, "Name").Trim
                ' Rows with a blank name are skipped because the name forms the collection key.
                If tName.Length = 0 Then Continue For
                Dim tAtt As New OOCObjectAttribute(rowInt(tRow, "ID", -1), tName, rowStr(tRow, "Description"), getValTypeName(rowInt(tRow, "ValTypeVID", -1)),
                                                   rowStr(tRow, "ValDefault"), rowStr(tRow, "ValList"), rowBool(tRow, "IsConstant"))
                ' A NULL ObjectVID becomes -1 and marks the attribute as global. Any negative
                ' stored ObjectVID is treated as global as well.
                tAtt.IsGlobal = rowInt(tRow, "ObjectVID", -1) < 0
                ' A NULL ThemeVID on the row falls back to the theme of the object being filled.
                tAtt.ThemeVID = rowInt(tRow, "ThemeVID", OOCObject.ThemeVID)
                tAtt.ObjectVID = rowInt(tRow, "ObjectVID", -1)
                tAtt.SortOrder = rowInt(tRow, "SortOrder", 0)
                ' Keys of a Visual Basic Collection are case-insensitive, so "Farbe" and "FARBE"
                ' count as one name. The later row replaces the earlier one and moves to the end
                ' of the collection rather than keeping its position.
                If tColl.Contains("TORTERIOKey_" & tName) Then tColl.Remove("TORTERIOKey_" & tName)
                tColl.Add(tAtt, "TORTERIOKey_" & tName)
            Next
            OOCObject.pAttributeColl = tColl
        End Sub

        ''' <summary>
        ''' Reads the draw functions of one object with their properties.
        ''' </summary>
        Friend Sub readObjectDrawFuncs(OOCObject As OOCObject)
            ' @p0 is the object ID in both queries. The property query's subquery limits the
            ' properties to this object's draw functions.
            Dim tRows As IEnumerable(Of DataRow) = pDBConn_Config.GetDataTable(SqlDrawFuncs & "WHERE ObjectVID = @p0" & SqlDrawFuncsOrder, OOCObject.ID).Rows.Cast(Of DataRow)
            Dim tProps As Dictionary(Of Integer, List(Of DataRow)) = groupRows(pDBConn_Config.GetDataTable(SqlDrawFuncProps & "WHERE DrawFuncVID IN (SELECT ID FROM OOCObjectDrawFunc WHERE ObjectVID = @p0)", OOCObject.ID), "DrawFuncVID")
            fillObjectDrawFuncs(OOCObject, tRows, tProps)
        End Sub
        ''' <summary>
        ''' Builds the object's draw functions from Rows and their properties from Props (rows
        ''' grouped by DrawFuncVID). Draw functions whose definition the meta database lacks are
        ''' reported and left out.
        ''' </summary>
        Private Sub fillObjectDrawFuncs(OOCObject As OOCObject, Rows As IEnumerable(Of DataRow), Props As Dictionary(Of Integer, List(Of DataRow)))
            ' The collection is built separately and assigned at the end, replacing the object's
            ' previous draw functions as a whole.
            Dim tColl As New Collection
            For Each tRow As DataRow In Rows
                ' A NULL definition ID becomes "-1". That key is unknown unless the meta database
                ' has a definition with ID -1, so such a row is reported and skipped.
                Dim tDefID As String = rowInt(tRow, "DefDrawFuncVID", -1).ToString
                If Not pDefDrawFuncColl.Contains(tDefID) Then
                    TORTERIOMessaging.MessageAdd2("Zeichenfunktion " & rowInt(tRow, "ID", -1) & ": Definition " & tDefID & " unbekannt", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                    Continue For
                End If
                Dim tDrawFunc As New OOCObjectDrawFunc(Me, rowInt(tRow, "ID", -1), OOCObject, rowInt(tRow, "DispRepVID", -1), CType(pDefDrawFuncColl(tDefID), OOCDefDrawFunc),
                                                       rowStr(tRow, "Description"), rowBool(tRow, "IsNeighbourDepending"), rowStr(tRow, "GridTxt"), rowBool(tRow, "IsErased"))
                tDrawFunc.pSortOrder = rowInt(tRow, "SortOrder", 0)
                ' Properties are matched by the draw function's own ID and loaded in the order of
                ' their grouped rows.
                For Each tPropRow As DataRow In rowsOf(Props, tDrawFunc.ID)
                    tDrawFunc.OOCDrawFuncPropsA.loadValue(rowStr(tPropRow, "PropName"), rowStr(tPropRow, "PropValue"))
                Next
                ' A duplicate draw function ID within one object makes Add throw.
                tColl.Add(tDrawFunc, tDrawFunc.ID.ToString)
            Next
            OOCObject.pDrawFuncColl = tColl
        End Sub

        ''' <summary>
        ''' Returns "System.String" for an unknown ID or an empty NetType. For example, a NULL
        ''' ValTypeVID read as -1 gives "System.String".
        ''' </summary>
        Friend Function getValTypeName(ValTypeVID As Integer) As String
            If pValTypes.ContainsKey(ValTypeVID) AndAlso pValTypes(ValTypeVID).Length > 0 Then Return pValTypes(ValTypeVID)
            Return GetType(String).FullName
        End Function
        ''' <summary>
        ''' Meta ID of a .NET type name; -1 when the meta database does not know it.
        ''' </summary>
        Friend Function getValTypeVID(ValTypeName As String) As Integer
            ' This is a linear, case-insensitive search. If several IDs share one type name, the
            ' entry the dictionary enumerates first is returned.
            For Each tEntry As KeyValuePair(Of Integer, String) In pValTypes
                If String.Equals(tEntry.Value, ValTypeName, StringComparison.OrdinalIgnoreCase) Then Return tEntry.Key
            Next
            Return -1
        End Function
        Friend Function getDefDrawFuncByName(Name As String) As OOCDefDrawFunc
            ' The search is case-insensitive. Because definitions were read ORDER BY ID, the one
            ' with the lowest ID wins among equal names. Nothing is returned when none matches.
            For Each tDef As OOCDefDrawFunc In pDefDrawFuncColl
                If String.Equals(tDef("Name").ToString, Name, StringComparison.OrdinalIgnoreCase) Then Return tDef
            Next
            Return Nothing
        End Function
#End Region

#Region "Tree"
        ''' <summary>
        ''' Adds one node per theme (Name "OOCTheme_ID", no Tag) holding one node per object
        ''' (Name "OOCObject_ID", Tag the OOCObject, tooltip the description). The object
        ''' remembers its node. ShowIDs appends the IDs to the texts; ShowAttributes and
        ''' ShowDrawFuncs add the attribute definitions and draw functions below each object (Tag
        ''' the item); ShowDispReps adds a node listing the display representations (Tag the
        ''' OOCDispRep); ExpandAll expands the new nodes.
        ''' </summary>
        Public Sub OOCObjectsToTree(ByRef Nodes As TreeNodeCollection,
                                    Optional ShowIDs As Boolean = False,
                                    Optional ShowAttributes As Boolean = False,
                                    Optional ShowDrawFuncs As Boolean = False,
                                    Optional ShowDispReps As Boolean = False,
                                    Optional ExpandAll As Boolean = False)
            ' Nothing for Nodes does nothing instead of throwing.
            If Nodes Is Nothing Then Exit Sub
            ' Themes are added in the collection's SortOrder, ID order.
            For Each tTheme As OOCTheme In pOOCThemeColl
                Dim tThemeNode As New TreeNode(tTheme.Name & If(ShowIDs, " [" & tTheme.ID & "]", ""))
                tThemeNode.Name = "OOCTheme_" & tTheme.ID.ToString
                tThemeNode.ToolTipText = tTheme.Description
                ' The theme node gets the theme as its Tag only when one of the three detail flags
                ' is on; otherwise the Tag stays Nothing.
                If ShowAttributes OrElse ShowDrawFuncs OrElse ShowDispReps Then tThemeNode.Tag = tTheme
                For Each tObj As OOCObject In getObjectsOfTheme(tTheme.ID)
                    Dim tObjNode As New TreeNode(tObj.Name & If(ShowIDs, " [" & tObj.ID & "]", ""))
                    tObjNode.Name = "OOCObject_" & tObj.ID.ToString
                    tObjNode.ToolTipText = tObj.Description
                    tObjNode.Tag = tObj
                    ' The object keeps the node of the tree that shows it (the palette's); a tree
                    ' built later by a form does not take it over while that node is in its tree.
                    If tObj.Node Is Nothing OrElse tObj.Node.TreeView Is Nothing Then tObj.Node = tObjNode
                    If ShowAttributes Then
                        ' Attributes appear in collection order: globals first, then own ones,
                        ' with any own attribute that replaced a global placed at the end.
                        For Each tAtt As OOCObjectAttribute In tObj.OOCAttributeColl
                            Dim tAttNode As New TreeNode("Attribut: " & tAtt("Name").ToString & If(tAtt.IsGlobal, " (Thema)", ""))
                            tAttNode.Name = "OOCAttribute_" & tAtt("ID").ToString
                            tAttNode.ToolTipText = tAtt("Description").ToString
                            tAttNode.Tag = tAtt
                            tObjNode.Nodes.Add(tAttNode)
                        Next
                    End If
                    If ShowDrawFuncs Then
                        For Each tDrawFunc As OOCObjectDrawFunc In tObj.OOCDrawFuncColl
                            ' When the draw function's display representation does not resolve,
                            ' its DispReprVID number is shown instead of a name.
                            Dim tDispRepName As String = If(tDrawFunc.OOCDispRep Is Nothing, tDrawFunc.DispReprVID.ToString, tDrawFunc.OOCDispRep.Name)
                            Dim tDrawNode As New TreeNode("Zeichenfunktion: " & tDrawFunc.DefDrawFuncName & " / " & tDispRepName & If(ShowIDs, " [" & tDrawFunc.ID & "]", ""))
                            tDrawNode.Name = "OOCDrawFunc_" & tDrawFunc.ID.ToString
                            tDrawNode.ToolTipText = tDrawFunc.Description
                            tDrawNode.Tag = tDrawFunc
                            ' Erased draw functions are still listed, only drawn in gray.
                            If tDrawFunc.IsErased Then tDrawNode.ForeColor = Color.Gray
                            tObjNode.Nodes.Add(tDrawNode)
                        Next
                    End If
                    tThemeNode.Nodes.Add(tObjNode)
                Next
                Nodes.Add(tThemeNode)
                If ExpandAll Then tThemeNode.ExpandAll()
            Next
            ' The representations node is added after all theme nodes, so it always comes last in
            ' Nodes.
            If ShowDispReps Then
                Dim tRepsNode As New TreeNode("Darstellungen")
                tRepsNode.Name = "OOCDispReps"
                For Each tDispRep As OOCDispRep In pOOCDispRepColl
                    Dim tRepNode As New TreeNode(tDispRep.Name & If(ShowIDs, " [" & tDispRep.ID & "]", ""))
                    tRepNode.Name = "OOCDispRep_" & tDispRep.ID.ToString
                    tRepNode.ToolTipText = tDispRep.Description
                    tRepNode.Tag = tDispRep
                    tRepsNode.Nodes.Add(tRepNode)
                Next
                Nodes.Add(tRepsNode)
                If ExpandAll Then tRepsNode.ExpandAll()
            End If
        End Sub

        ''' <summary>
        ''' The theme's objects in configured order.
        ''' </summary>
        Friend Function getObjectsOfTheme(ThemeID As Integer) As List(Of OOCObject)
            Dim tList As New List(Of OOCObject)
            For Each tObj As OOCObject In pOOCObjectColl
                If tObj.ThemeVID = ThemeID Then tList.Add(tObj)
            Next
            ' Objects are sorted by SortOrder, then ID, on every call. The result does not depend
            ' on the collection's own order, and the full collection is scanned each time.
            Return tList.OrderBy(Function(o) o.pSortOrder).ThenBy(Function(o) o.ID).ToList
        End Function
#End Region

        ''' <summary>
        ''' Releases the collections and closes both connections.
        ''' </summary>
        Public Sub myFinalize()
            ' Dropping the node references keeps the objects from holding on to tree nodes after
            ' release.
            For Each tObj As OOCObject In pOOCObjectColl
                tObj.Node = Nothing
            Next
            ' The fields are replaced with new empty collections rather than set to Nothing, so
            ' the properties keep returning usable, empty collections afterwards.
            pOOCObjectColl = New Collection
            pOOCThemeColl = New Collection
            pOOCDispRepColl = New Collection
            pOOCDispScaleColl = New Collection
            pDefDrawFuncColl = New Collection
            pDefThemeTypeColl = New Collection
            pValTypes.Clear()
            If pDBConn_Config IsNot Nothing Then pDBConn_Config.Close()
            ' The meta connection is closed only when it is a different object from the
            ' configuration connection, so a shared connection is closed once. Both connections
            ' stay referenced by the properties.
            If pDBConn_Meta IsNot Nothing AndAlso Not pDBConn_Meta Is pDBConn_Config Then pDBConn_Meta.Close()
        End Sub

    End Class
End Namespace
