Imports System.ComponentModel
Imports System.Globalization

Namespace OOCConfig
    Partial Public Class OOCConfigData

    ''' <summary>
    ''' The properties of one draw function. The configuration stores them as name/value rows
    ''' (OOCObjectDrawFuncProp); a property without a row has its default. Values are kept as
    ''' invariant text and converted on reading, so "0.5" and "0,5" both read as 0.5.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public Class OOCObjectDrawFuncPropA
        Private pConfigData As OOCConfigData
        ''' <summary>
        ''' The draw function these properties describe, as given to the constructor. It is exposed
        ''' read-only through OOCObjectDrawFunc, and it is Nothing when the set was created only to
        ''' supply defaults.
        ''' </summary>
        Private pDrawFunc As OOCObjectDrawFunc
        ''' <summary>
        ''' Stored text per property name, compared case-insensitively with ordinal rules. A row
        ''' loaded as "blockscale" therefore answers the BlockScale getter, and a later set of
        ''' BlockScale overwrites that entry instead of adding a second one. Only names present here
        ''' can differ from their defaults. No value is ever Nothing, because loadValue and setVal
        ''' both turn Nothing into "".
        ''' </summary>
        Private pVals As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Lazily built table behind OOCObjIDsNeighboursNoDispRep_AsHashtable; Nothing means it is
        ''' rebuilt on the next read. loadValue and setVal reset it whenever any property changes,
        ''' not only the list it is built from.
        ''' </summary>
        Private pNeighbours As Hashtable
        ''' <summary>
        ''' Cache for OOCObjIDsNeighboursNoDispRep_AsHashtable2, cleared at the same points as
        ''' pNeighbours so the two tables never lag behind the stored text.
        ''' </summary>
        Private pNeighbours2 As Hashtable
        ''' <summary>
        ''' Set only by setVal, and only when a stored text really changes. loadValue leaves it
        ''' alone, so filling the set from the database does not count as a change. Nothing in this
        ''' class clears it again; code elsewhere in the assembly reads it through Friend access.
        ''' </summary>
        Friend pChanged As Boolean = False

        ''' <summary>
        ''' DrawFunc Nothing gives a property set with all defaults.
        ''' </summary>
        Public Sub New(ConfigData As OOCConfigData, DrawFunc As OOCObjectDrawFunc)
            ' No values are loaded here. The dictionary starts empty, so every getter returns its
            ' default until loadValue or a setter stores a row.
            pConfigData = ConfigData
            pDrawFunc = DrawFunc
        End Sub

        ''' <summary>
        ''' Hidden from the property grid, so that editing shows only the draw settings and not the
        ''' owning draw function.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property OOCObjectDrawFunc As OOCObjectDrawFunc
            Get
                Return pDrawFunc
            End Get
        End Property

        ''' <summary>
        ''' The stored (non-default) values by property name.
        ''' </summary>
        Friend ReadOnly Property StoredValues As Dictionary(Of String, String)
            Get
                ' Hands out the live dictionary, not a copy. Entries changed through it are seen
                ' by every getter, but they bypass setVal: the neighbour caches are not cleared
                ' and pChanged is not set.
                Return pVals
            End Get
        End Property
        ''' <summary>
        ''' Takes a value as read from the configuration database.
        ''' </summary>
        Friend Sub loadValue(Name As String, Value As String)
            ' Names that are Nothing, empty or only white space are dropped silently. Other names
            ' are trimmed, so " Width " and "Width" land in the same entry.
            If Name Is Nothing OrElse Name.Trim.Length = 0 Then Exit Sub
            ' A repeated name overwrites the earlier row, case ignored, so the last row read wins.
            ' The value itself is kept untrimmed: numeric getters trim it on reading, while string
            ' getters return it exactly as stored.
            pVals(Name.Trim) = If(Value, "")
            ' Any loaded row might be one of the neighbour lists, so both cached tables are
            ' dropped and rebuilt on their next read.
            pNeighbours = Nothing
            pNeighbours2 = Nothing
        End Sub

        ''' <summary>
        ''' Base of every getter. DefaultValue is used only when the name is absent; a stored ""
        ''' comes back as "". The typed getters pass Nothing as the default so they can tell "no
        ''' row" apart from stored text.
        ''' </summary>
        Private Function getStr(Name As String, DefaultValue As String) As String
            Dim tVal As String = Nothing
            ' The IsNot Nothing test can only pass, since both writers store "" in place of
            ' Nothing.
            If pVals.TryGetValue(Name, tVal) AndAlso tVal IsNot Nothing Then Return tVal
            Return DefaultValue
        End Function
        ''' <summary>
        ''' Commas become points before an invariant parse, so "0,5", "0.5" and " 0.5 " all give
        ''' 0.5, and "1e3" gives 1000. No exception is raised for bad text; the default is returned
        ''' instead.
        ''' </summary>
        Private Function getDbl(Name As String, DefaultValue As Double) As Double
            Dim tVal As String = getStr(Name, Nothing)
            Dim tRes As Double
            ' NumberStyles.Float allows surrounding white space, a leading sign, a decimal point
            ' and an exponent, but no group separators. Text holding both marks, such as
            ' "1,234.5", becomes "1.234.5", fails to parse and falls to the default. An empty or
            ' non-numeric row does the same.
            If tVal IsNot Nothing AndAlso Double.TryParse(tVal.Trim.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, tRes) Then Return tRes
            Return DefaultValue
        End Function
        ''' <summary>
        ''' Reads through getDbl, so "7,0" and "7.4" both give 7. Math.Round rounds halves to even
        ''' by default: "2.5" gives 2, "3.5" gives 4 and "-0.5" gives 0.
        ''' </summary>
        Private Function getInt(Name As String, DefaultValue As Integer) As Integer
            ' A stored number beyond Integer range makes CInt throw OverflowException rather than
            ' return the default, because the parse itself succeeded.
            Return CInt(Math.Round(getDbl(Name, DefaultValue)))
        End Function
        ''' <summary>
        ''' Narrows the rounded Integer; "256" stays 256.
        ''' </summary>
        Private Function getShort(Name As String, DefaultValue As Short) As Short
            ' A stored value outside Short range, such as "40000", passes getInt but makes CShort
            ' throw OverflowException.
            Return CShort(getInt(Name, DefaultValue))
        End Function
        ''' <summary>
        ''' "1", "-1", "True", "Ja", "Yes" read as True.
        ''' </summary>
        Private Function getBool(Name As String, DefaultValue As Boolean) As Boolean
            ' Works on raw text, not through getDbl, so numeric and word forms both reach
            ' isTrueText.
            Dim tVal As String = getStr(Name, Nothing)
            ' Blank or white-space text counts as no row and returns DefaultValue.
            If tVal Is Nothing OrElse tVal.Trim.Length = 0 Then Return DefaultValue
            ' Once a non-blank row exists, isTrueText alone decides and DefaultValue plays no
            ' part. This matters for properties whose default is True.
            Return isTrueText(tVal)
        End Function
        ''' <summary>
        ''' Enum values may be stored by name or by number.
        ''' </summary>
        Private Function getEnum(Name As String, EnumType As Type, DefaultValue As Object) As Object
            ' Same blank handling as getBool: an empty row leaves the default in force.
            Dim tVal As String = getStr(Name, Nothing)
            If tVal Is Nothing OrElse tVal.Trim.Length = 0 Then Return DefaultValue
            Try
                ' With ignoreCase, Enum.Parse accepts a member name in any case, a comma-separated
                ' list of names, or a number. A number is accepted even when no member has it, and
                ' it comes back as that numeric enum value.
                Return [Enum].Parse(EnumType, tVal.Trim, True)
            Catch ex As Exception
                ' Unknown names and numbers outside the enum's underlying range make Parse throw.
                ' The exception is swallowed and the default returned, so bad text never reaches
                ' the caller as an error.
                Return DefaultValue
            End Try
        End Function
        ''' <summary>
        ''' Turns Value into the same invariant text that loadValue receives from the database, so
        ''' edited values and loaded values go through identical parsing. Every property setter
        ''' calls it with its own name as the key.
        ''' </summary>
        Private Sub setVal(Name As String, Value As Object)
            Dim tStr As String
            ' Only string setters can pass Nothing. It is stored as "", which string getters
            ' return as "" and which numeric, Boolean and enum getters treat as absent.
            If Value Is Nothing Then
                tStr = ""
            ElseIf TypeOf Value Is Boolean Then
                ' Booleans are written as "1" or "0". Boolean does not implement IFormattable, so
                ' without this branch it would fall through to ToString and store "True" or
                ' "False".
                tStr = If(CBool(Value), "1", "0")
            ElseIf TypeOf Value Is [Enum] Then
                ' Enums are stored by member name; for example, SymbAlignment.ALIGN_ALWAYS is
                ' stored as "ALIGN_ALWAYS", which getEnum parses back. A value with no member is
                ' stored as its number.
                tStr = Value.ToString
            ElseIf TypeOf Value Is IFormattable Then
                ' Double, Integer and Short are formatted with the invariant culture. 0.5 is
                ' therefore stored as "0.5" under any UI culture, which is the form getDbl parses.
                tStr = CType(Value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Else
                ' Strings keep their text unchanged, including leading and trailing spaces.
                tStr = Value.ToString
            End If
            Dim tOld As String = Nothing
            ' If the stored text is already equal, nothing happens: pChanged keeps its state and
            ' the caches survive. The comparison is between texts, not with the default. Setting
            ' BlockScale to 1 with no row therefore still adds a row "1", although the getter
            ' already returned 1.
            If pVals.TryGetValue(Name, tOld) AndAlso tOld = tStr Then Exit Sub
            ' For an existing name the dictionary keeps the key spelling it first received and
            ' only replaces the value.
            pVals(Name) = tStr
            ' Any property may be a neighbour list, so both caches are cleared after every real
            ' change.
            pNeighbours = Nothing
            pNeighbours2 = Nothing
            pChanged = True
        End Sub

        ''' <summary>
        ''' Neighbour objects whose borders get no display, from OOCObjIDsNeighboursNoDispRep
        ''' ("12;14"), keyed by the object ID text.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property OOCObjIDsNeighboursNoDispRep_AsHashtable As Hashtable
            Get
                ' Built on first read from the current OOCObjIDsNeighboursNoDispRep text and kept
                ' until any value changes; for example, "12; 14 ;12" gives the keys "12" and "14".
                ' The returned table is the cached instance itself, so a caller changing it alters
                ' what later reads see.
                If pNeighbours Is Nothing Then pNeighbours = entryTable(OOCObjIDsNeighboursNoDispRep, "")
                Return pNeighbours
            End Get
        End Property
        ''' <summary>
        ''' Entries "objectID@splitter" of OOCObjIDsNeighboursNoDispRep2 ("12@3;14@4"), each
        ''' keyed by itself.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property OOCObjIDsNeighboursNoDispRep_AsHashtable2 As Hashtable
            Get
                ' Only entries containing "@" are kept. "12@3;14; 14@4 " gives "12@3" and "14@4",
                ' while "14" is skipped. The entries are not split at the "@".
                If pNeighbours2 Is Nothing Then pNeighbours2 = entryTable(OOCObjIDsNeighboursNoDispRep2, "@")
                Return pNeighbours2
            End Get
        End Property

        ''' <summary>
        ''' The ";"-separated entries of Text that contain Mark, trimmed and each once, keyed by themselves.
        ''' </summary>
        Private Shared Function entryTable(Text As String, Mark As String) As Hashtable
            ' Keys are the trimmed entry texts and compare case-sensitively. Each value equals its
            ' key, so callers can test membership with ContainsKey or read the entry back.
            Dim RetTable As New Hashtable
            ' Empty parts are kept by Split, so "12;;14;" yields blank parts that the next test
            ' drops. Text always comes from a getter with a non-Nothing result.
            For Each tPart As String In Text.Split(";"c)
                ' The duplicate test on the trimmed text keeps Hashtable.Add from throwing
                ' ArgumentException on a repeated entry such as "12;12". The "@" test runs on the
                ' untrimmed part, which gives the same answer, because trimming removes only
                ' spaces.
                If tPart.Trim.Length > 0 AndAlso tPart.Contains(Mark) AndAlso Not RetTable.ContainsKey(tPart.Trim) Then RetTable.Add(tPart.Trim, tPart.Trim)
            Next
            Return RetTable
        End Function

        ''' <summary>
        ''' ExpandableObjectConverter shows this text as the collapsed value of this object in a
        ''' property grid.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Counts stored rows, including empty ones and ones whose text matches the default, so
            ' it can be non-zero while every getter returns its default.
            Return pVals.Count.ToString & " Eigenschaften gesetzt"
        End Function

        ''' <summary>
        ''' Each property's getter and setter pass the same literal, and it must equal the row name
        ''' stored in the database, case ignored. If one literal changes without the other, the
        ''' setter writes a row that the getter never reads. Here the default is "".
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoBlockNameA As String
            Get
                Return getStr("AnnoBlockNameA", "")
            End Get
            Set(value As String)
                setVal("AnnoBlockNameA", value)
            End Set
        End Property
        <Category("Annotation")>
        Public Property AnnoBlockNameB As String
            Get
                Return getStr("AnnoBlockNameB", "")
            End Get
            Set(value As String)
                setVal("AnnoBlockNameB", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 1 when there is no row. A stored "2,5" reads as 2.5, and unparsable text
        ''' falls back to 1 rather than 0.
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoBlockScaleA As Double
            Get
                Return getDbl("AnnoBlockScaleA", 1)
            End Get
            Set(value As Double)
                setVal("AnnoBlockScaleA", value)
            End Set
        End Property
        ''' <summary>
        ''' Works like AnnoBlockScaleA but under its own row, also defaulting to 1.
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoBlockScaleB As Double
            Get
                Return getDbl("AnnoBlockScaleB", 1)
            End Get
            Set(value As Double)
                setVal("AnnoBlockScaleB", value)
            End Set
        End Property
        ''' <summary>
        ''' False with no row or a blank row; setting it stores "1" or "0".
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoLineDraw As Boolean
            Get
                Return getBool("AnnoLineDraw", False)
            End Get
            Set(value As Boolean)
                setVal("AnnoLineDraw", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0; the setter writes it in invariant form.
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoLineMinDist As Double
            Get
                Return getDbl("AnnoLineMinDist", 0)
            End Get
            Set(value As Double)
                setVal("AnnoLineMinDist", value)
            End Set
        End Property
        <Category("Annotation")>
        Public Property AnnoLineToBorder As Boolean
            Get
                Return getBool("AnnoLineToBorder", False)
            End Get
            Set(value As Boolean)
                setVal("AnnoLineToBorder", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer read through getDbl, so a stored "3.6" reads as 4.
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoLineToBorderThemeID As Integer
            Get
                Return getInt("AnnoLineToBorderThemeID", 0)
            End Get
            Set(value As Integer)
                setVal("AnnoLineToBorderThemeID", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to -1, so an absent row and a stored "-1" read the same. Assigning -1 still
        ''' adds a row.
        ''' </summary>
        <Category("Annotation")>
        Public Property AnnoLineWeightInternal As Integer
            Get
                Return getInt("AnnoLineWeightInternal", -1)
            End Get
            Set(value As Integer)
                setVal("AnnoLineWeightInternal", value)
            End Set
        End Property
        <Category("Annotation")>
        Public Property AttFill As String
            Get
                Return getStr("AttFill", "")
            End Get
            Set(value As String)
                setVal("AttFill", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0; a comma or a point in the stored text both work.
        ''' </summary>
        <Category("Annotation")>
        Public Property BackGroundBlockDist As Double
            Get
                Return getDbl("BackGroundBlockDist", 0)
            End Get
            Set(value As Double)
                setVal("BackGroundBlockDist", value)
            End Set
        End Property
        <Category("Annotation")>
        Public Property BackGroundBlockName As String
            Get
                Return getStr("BackGroundBlockName", "")
            End Get
            Set(value As String)
                setVal("BackGroundBlockName", value)
            End Set
        End Property
        ''' <summary>
        ''' False unless a non-blank row says otherwise through isTrueText.
        ''' </summary>
        <Category("Block")>
        Public Property BlockDistIsAbsolute As Boolean
            Get
                Return getBool("BlockDistIsAbsolute", False)
            End Get
            Set(value As Boolean)
                setVal("BlockDistIsAbsolute", value)
            End Set
        End Property
        ''' <summary>
        ''' Stored and returned as free text; no numeric parsing happens in this class.
        ''' </summary>
        <Category("Block")>
        Public Property BlockDistStr As String
            Get
                Return getStr("BlockDistStr", "")
            End Get
            Set(value As String)
                setVal("BlockDistStr", value)
            End Set
        End Property
        <Category("Block")>
        Public Property BlockDistVariaStr As String
            Get
                Return getStr("BlockDistVariaStr", "")
            End Get
            Set(value As String)
                setVal("BlockDistVariaStr", value)
            End Set
        End Property
        <Category("Block")>
        Public Property BlockName As String
            Get
                Return getStr("BlockName", "")
            End Get
            Set(value As String)
                setVal("BlockName", value)
            End Set
        End Property
        <Category("Block")>
        Public Property BlockRotAdditiveAtt As String
            Get
                Return getStr("BlockRotAdditiveAtt", "")
            End Get
            Set(value As String)
                setVal("BlockRotAdditiveAtt", value)
            End Set
        End Property
        <Category("Block")>
        Public Property BlockRotationVariaStr As String
            Get
                Return getStr("BlockRotationVariaStr", "")
            End Get
            Set(value As String)
                setVal("BlockRotationVariaStr", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 1. Assigning 1 when no row exists adds the row "1", which raises the
        ''' ToString count and sets pChanged.
        ''' </summary>
        <Category("Block")>
        Public Property BlockScale As Double
            Get
                Return getDbl("BlockScale", 1)
            End Get
            Set(value As Double)
                setVal("BlockScale", value)
            End Set
        End Property
        ''' <summary>
        ''' Any fractional stored value is rounded half to even on reading.
        ''' </summary>
        <Category("Block")>
        Public Property BlockScaleAddAttScaleType As Integer
            Get
                Return getInt("BlockScaleAddAttScaleType", 0)
            End Get
            Set(value As Integer)
                setVal("BlockScaleAddAttScaleType", value)
            End Set
        End Property
        <Category("Block")>
        Public Property BlockScaleAddFormula As String
            Get
                Return getStr("BlockScaleAddFormula", "")
            End Get
            Set(value As String)
                setVal("BlockScaleAddFormula", value)
            End Set
        End Property
        <Category("Block")>
        Public Property BlockScaleVariaStr As String
            Get
                Return getStr("BlockScaleVariaStr", "")
            End Get
            Set(value As String)
                setVal("BlockScaleVariaStr", value)
            End Set
        End Property
        ''' <summary>
        ''' Plain text; an empty stored value and a missing row both read as "".
        ''' </summary>
        <Category("DGM")>
        Public Property DgmDestName As String
            Get
                Return getStr("DgmDestName", "")
            End Get
            Set(value As String)
                setVal("DgmDestName", value)
            End Set
        End Property
        ''' <summary>
        ''' A blank row keeps the False default.
        ''' </summary>
        <Category("DGM")>
        Public Property DgmExpToFaces As Boolean
            Get
                Return getBool("DgmExpToFaces", False)
            End Get
            Set(value As Boolean)
                setVal("DgmExpToFaces", value)
            End Set
        End Property
        <Category("DGM")>
        Public Property DgmGradingDestHeightStr As String
            Get
                Return getStr("DgmGradingDestHeightStr", "")
            End Get
            Set(value As String)
                setVal("DgmGradingDestHeightStr", value)
            End Set
        End Property
        <Category("DGM")>
        Public Property DgmGradingDestHeightType As String
            Get
                Return getStr("DgmGradingDestHeightType", "")
            End Get
            Set(value As String)
                setVal("DgmGradingDestHeightType", value)
            End Set
        End Property
        <Category("DGM")>
        Public Property DgmGradingNeigungStr As String
            Get
                Return getStr("DgmGradingNeigungStr", "")
            End Get
            Set(value As String)
                setVal("DgmGradingNeigungStr", value)
            End Set
        End Property
        <Category("DGM")>
        Public Property DgmMoveUpStr As String
            Get
                Return getStr("DgmMoveUpStr", "")
            End Get
            Set(value As String)
                setVal("DgmMoveUpStr", value)
            End Set
        End Property
        <Category("DGM")>
        Public Property DgmRemoveInsideData As Boolean
            Get
                Return getBool("DgmRemoveInsideData", False)
            End Get
            Set(value As Boolean)
                setVal("DgmRemoveInsideData", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 0; "2,5" reads as 2.5 and rounds to 2.
        ''' </summary>
        <Category("Allgemein")>
        Public Property DispOrder As Integer
            Get
                Return getInt("DispOrder", 0)
            End Get
            Set(value As Integer)
                setVal("DispOrder", value)
            End Set
        End Property
        <Category("Auflösen")>
        Public Property DissolveExludeAttNames As String
            Get
                Return getStr("DissolveExludeAttNames", "")
            End Get
            Set(value As String)
                setVal("DissolveExludeAttNames", value)
            End Set
        End Property
        <Category("Auflösen")>
        Public Property DissolveIncludeAttNames As String
            Get
                Return getStr("DissolveIncludeAttNames", "")
            End Get
            Set(value As String)
                setVal("DissolveIncludeAttNames", value)
            End Set
        End Property
        <Category("Auflösen")>
        Public Property DissolveName As String
            Get
                Return getStr("DissolveName", "")
            End Get
            Set(value As String)
                setVal("DissolveName", value)
            End Set
        End Property
        <Category("Auflösen")>
        Public Property DissolveOOCObjIDs As String
            Get
                Return getStr("DissolveOOCObjIDs", "")
            End Get
            Set(value As String)
                setVal("DissolveOOCObjIDs", value)
            End Set
        End Property
        <Category("Allgemein")>
        Public Property DrawFilterEval As String
            Get
                Return getStr("DrawFilterEval", "")
            End Get
            Set(value As String)
                setVal("DrawFilterEval", value)
            End Set
        End Property
        ''' <summary>
        ''' A Short defaulting to 50. It is read through getDbl and rounded half to even, so "50.5"
        ''' reads as 50 and "50,7" as 51.
        ''' </summary>
        <Category("Allgemein")>
        Public Property DrawOrderFinal As Short
            Get
                Return getShort("DrawOrderFinal", 50)
            End Get
            Set(value As Short)
                setVal("DrawOrderFinal", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 256. EntColor2 to EntColor4 follow and each keeps its own row and the same
        ''' default. Values outside Short range throw on reading.
        ''' </summary>
        <Category("Objekt")>
        Public Property EntColor As Short
            Get
                Return getShort("EntColor", 256)
            End Get
            Set(value As Short)
                setVal("EntColor", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntColor2 As Short
            Get
                Return getShort("EntColor2", 256)
            End Get
            Set(value As Short)
                setVal("EntColor2", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntColor3 As Short
            Get
                Return getShort("EntColor3", 256)
            End Get
            Set(value As Short)
                setVal("EntColor3", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntColor4 As Short
            Get
                Return getShort("EntColor4", 256)
            End Get
            Set(value As Short)
                setVal("EntColor4", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntExplode As Boolean
            Get
                Return getBool("EntExplode", False)
            End Get
            Set(value As Boolean)
                setVal("EntExplode", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntLineType As String
            Get
                Return getStr("EntLineType", "")
            End Get
            Set(value As String)
                setVal("EntLineType", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0, not to 1 like the block and hatch scales.
        ''' </summary>
        <Category("Objekt")>
        Public Property EntLineTypeScale As Double
            Get
                Return getDbl("EntLineTypeScale", 0)
            End Get
            Set(value As Double)
                setVal("EntLineTypeScale", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to -1 when there is no row.
        ''' </summary>
        <Category("Objekt")>
        Public Property EntLineWeightInternal As Integer
            Get
                Return getInt("EntLineWeightInternal", -1)
            End Get
            Set(value As Integer)
                setVal("EntLineWeightInternal", value)
            End Set
        End Property
        ''' <summary>
        ''' A Short defaulting to 0. It and its three numbered siblings are read independently.
        ''' </summary>
        <Category("Objekt")>
        Public Property EntTransparency As Short
            Get
                Return getShort("EntTransparency", 0)
            End Get
            Set(value As Short)
                setVal("EntTransparency", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntTransparency2 As Short
            Get
                Return getShort("EntTransparency2", 0)
            End Get
            Set(value As Short)
                setVal("EntTransparency2", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntTransparency3 As Short
            Get
                Return getShort("EntTransparency3", 0)
            End Get
            Set(value As Short)
                setVal("EntTransparency3", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntTransparency4 As Short
            Get
                Return getShort("EntTransparency4", 0)
            End Get
            Set(value As Short)
                setVal("EntTransparency4", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to -1. It and its numbered siblings are Integers read through getDbl, so a
        ''' stored number beyond Integer range throws rather than defaulting.
        ''' </summary>
        <Category("Objekt")>
        Public Property EntTrueColor As Integer
            Get
                Return getInt("EntTrueColor", -1)
            End Get
            Set(value As Integer)
                setVal("EntTrueColor", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntTrueColor2 As Integer
            Get
                Return getInt("EntTrueColor2", -1)
            End Get
            Set(value As Integer)
                setVal("EntTrueColor2", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntTrueColor3 As Integer
            Get
                Return getInt("EntTrueColor3", -1)
            End Get
            Set(value As Integer)
                setVal("EntTrueColor3", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property EntTrueColor4 As Integer
            Get
                Return getInt("EntTrueColor4", -1)
            End Get
            Set(value As Integer)
                setVal("EntTrueColor4", value)
            End Set
        End Property
        ''' <summary>
        ''' The default is False; only a non-blank row can change it.
        ''' </summary>
        <Category("Allgemein")>
        Public Property FillFromSubObjects As Boolean
            Get
                Return getBool("FillFromSubObjects", False)
            End Get
            Set(value As Boolean)
                setVal("FillFromSubObjects", value)
            End Set
        End Property
        ''' <summary>
        ''' Kept as an Integer, unlike the SymbVertex alignments, which go through getEnum and are
        ''' stored by name.
        ''' </summary>
        <Category("Symbole")>
        Public Property FollowLineSymbAlignment As Integer
            Get
                Return getInt("FollowLineSymbAlignment", 0)
            End Get
            Set(value As Integer)
                setVal("FollowLineSymbAlignment", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property HatchAngleAdditiveAtt As String
            Get
                Return getStr("HatchAngleAdditiveAtt", "")
            End Get
            Set(value As String)
                setVal("HatchAngleAdditiveAtt", value)
            End Set
        End Property
        ''' <summary>
        ''' Text such as "45,0" reads as 45; unparsable text reads as 0.
        ''' </summary>
        <Category("Schraffur")>
        Public Property HatchPatternAngle As Double
            Get
                Return getDbl("HatchPatternAngle", 0)
            End Get
            Set(value As Double)
                setVal("HatchPatternAngle", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property HatchPatternAngle2 As Double
            Get
                Return getDbl("HatchPatternAngle2", 0)
            End Get
            Set(value As Double)
                setVal("HatchPatternAngle2", value)
            End Set
        End Property
        ''' <summary>
        ''' "SOLID" is returned only when no row exists. A stored empty value, including one set
        ''' from Nothing, reads as "".
        ''' </summary>
        <Category("Schraffur")>
        Public Property HatchPatternName As String
            Get
                Return getStr("HatchPatternName", "SOLID")
            End Get
            Set(value As String)
                setVal("HatchPatternName", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property HatchPatternName2 As String
            Get
                Return getStr("HatchPatternName2", "")
            End Get
            Set(value As String)
                setVal("HatchPatternName2", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 1, as does HatchPatternScale2 below, each under its own row.
        ''' </summary>
        <Category("Schraffur")>
        Public Property HatchPatternScale As Double
            Get
                Return getDbl("HatchPatternScale", 1)
            End Get
            Set(value As Double)
                setVal("HatchPatternScale", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property HatchPatternScale2 As Double
            Get
                Return getDbl("HatchPatternScale2", 1)
            End Get
            Set(value As Double)
                setVal("HatchPatternScale2", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property HatchScaleMultiplierAtt As String
            Get
                Return getStr("HatchScaleMultiplierAtt", "")
            End Get
            Set(value As String)
                setVal("HatchScaleMultiplierAtt", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property LTypeScaleMultiplierAtt As String
            Get
                Return getStr("LTypeScaleMultiplierAtt", "")
            End Get
            Set(value As String)
                setVal("LTypeScaleMultiplierAtt", value)
            End Set
        End Property
        ''' <summary>
        ''' A Short defaulting to 7.
        ''' </summary>
        <Category("Layer")>
        Public Property LayerColor As Short
            Get
                Return getShort("LayerColor", 7)
            End Get
            Set(value As Short)
                setVal("LayerColor", value)
            End Set
        End Property
        <Category("Layer")>
        Public Property LayerLineType As String
            Get
                Return getStr("LayerLineType", "")
            End Get
            Set(value As String)
                setVal("LayerLineType", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to -3 when there is no row.
        ''' </summary>
        <Category("Layer")>
        Public Property LayerLineWeightInternal As Integer
            Get
                Return getInt("LayerLineWeightInternal", -3)
            End Get
            Set(value As Integer)
                setVal("LayerLineWeightInternal", value)
            End Set
        End Property
        <Category("Layer")>
        Public Property LayerName As String
            Get
                Return getStr("LayerName", "")
            End Get
            Set(value As String)
                setVal("LayerName", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to True. Only a non-blank row can turn it off, and isTrueText decides whether
        ''' it does.
        ''' </summary>
        <Category("Layer")>
        Public Property LayerPlotable As Boolean
            Get
                Return getBool("LayerPlotable", True)
            End Get
            Set(value As Boolean)
                setVal("LayerPlotable", value)
            End Set
        End Property
        <Category("Layer")>
        Public Property LayerTransparency As Short
            Get
                Return getShort("LayerTransparency", 0)
            End Get
            Set(value As Short)
                setVal("LayerTransparency", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer defaulting to -1, read with rounding like the other colour values.
        ''' </summary>
        <Category("Layer")>
        Public Property LayerTrueColor As Integer
            Get
                Return getInt("LayerTrueColor", -1)
            End Get
            Set(value As Integer)
                setVal("LayerTrueColor", value)
            End Set
        End Property
        <Category("Objekt")>
        Public Property MaterialName As String
            Get
                Return getStr("MaterialName", "")
            End Get
            Set(value As String)
                setVal("MaterialName", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0; the invariant form is written back by the setter.
        ''' </summary>
        <Category("Linie")>
        Public Property OffsetDist As Double
            Get
                Return getDbl("OffsetDist", 0)
            End Get
            Set(value As Double)
                setVal("OffsetDist", value)
            End Set
        End Property
        <Category("Linie")>
        Public Property OffsetDistAttribute As String
            Get
                Return getStr("OffsetDistAttribute", "")
            End Get
            Set(value As String)
                setVal("OffsetDistAttribute", value)
            End Set
        End Property
        <Category("Linie")>
        Public Property OffsetDistIsAbsolute As Boolean
            Get
                Return getBool("OffsetDistIsAbsolute", False)
            End Get
            Set(value As Boolean)
                setVal("OffsetDistIsAbsolute", value)
            End Set
        End Property
        ''' <summary>
        ''' Its setter goes through setVal, which clears both cached tables, so
        ''' OOCObjIDsNeighboursNoDispRep_AsHashtable reflects new text on its next read.
        ''' </summary>
        <Category("Auflösen")>
        Public Property OOCObjIDsNeighboursNoDispRep As String
            Get
                Return getStr("OOCObjIDsNeighboursNoDispRep", "")
            End Get
            Set(value As String)
                setVal("OOCObjIDsNeighboursNoDispRep", value)
            End Set
        End Property
        ''' <summary>
        ''' The source text for OOCObjIDsNeighboursNoDispRep_AsHashtable2. Entries without "@"
        ''' remain in this text but are left out of that table.
        ''' </summary>
        <Category("Auflösen")>
        Public Property OOCObjIDsNeighboursNoDispRep2 As String
            Get
                Return getStr("OOCObjIDsNeighboursNoDispRep2", "")
            End Get
            Set(value As String)
                setVal("OOCObjIDsNeighboursNoDispRep2", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to True, as does PLineDraw2; a blank row keeps it True.
        ''' </summary>
        <Category("Linie")>
        Public Property PLineDraw1 As Boolean
            Get
                Return getBool("PLineDraw1", True)
            End Get
            Set(value As Boolean)
                setVal("PLineDraw1", value)
            End Set
        End Property
        <Category("Linie")>
        Public Property PLineDraw2 As Boolean
            Get
                Return getBool("PLineDraw2", True)
            End Get
            Set(value As Boolean)
                setVal("PLineDraw2", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0, read independently of PLineWidth2.
        ''' </summary>
        <Category("Linie")>
        Public Property PLineWidth1 As Double
            Get
                Return getDbl("PLineWidth1", 0)
            End Get
            Set(value As Double)
                setVal("PLineWidth1", value)
            End Set
        End Property
        <Category("Linie")>
        Public Property PLineWidth2 As Double
            Get
                Return getDbl("PLineWidth2", 0)
            End Get
            Set(value As Double)
                setVal("PLineWidth2", value)
            End Set
        End Property
        <Category("Linie")>
        Public Property PolyLineGen As Boolean
            Get
                Return getBool("PolyLineGen", False)
            End Get
            Set(value As Boolean)
                setVal("PolyLineGen", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0. It is returned as parsed, with no conversion or range check in
        ''' this class.
        ''' </summary>
        <Category("Allgemein")>
        Public Property RotationRad As Double
            Get
                Return getDbl("RotationRad", 0)
            End Get
            Set(value As Double)
                setVal("RotationRad", value)
            End Set
        End Property
        ''' <summary>
        ''' Stored and returned as text, not parsed as a number here.
        ''' </summary>
        <Category("Schraffur")>
        Public Property SegAngle As String
            Get
                Return getStr("SegAngle", "")
            End Get
            Set(value As String)
                setVal("SegAngle", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer defaulting to 0, rounded from any fractional text.
        ''' </summary>
        <Category("Schraffur")>
        Public Property SegBaseThemeID As Integer
            Get
                Return getInt("SegBaseThemeID", 0)
            End Get
            Set(value As Integer)
                setVal("SegBaseThemeID", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property SegHatchDist As Double
            Get
                Return getDbl("SegHatchDist", 0)
            End Get
            Set(value As Double)
                setVal("SegHatchDist", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property SegHatchDist2 As Double
            Get
                Return getDbl("SegHatchDist2", 0)
            End Get
            Set(value As Double)
                setVal("SegHatchDist2", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property SegHatchDistAMultiplierAtt As String
            Get
                Return getStr("SegHatchDistAMultiplierAtt", "")
            End Get
            Set(value As String)
                setVal("SegHatchDistAMultiplierAtt", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property SegHatchDistBMultiplierAtt As String
            Get
                Return getStr("SegHatchDistBMultiplierAtt", "")
            End Get
            Set(value As String)
                setVal("SegHatchDistBMultiplierAtt", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to True, like SegHatchVisible2, so the hatch flags start on while most other
        ''' flags start off.
        ''' </summary>
        <Category("Schraffur")>
        Public Property SegHatchVisible1 As Boolean
            Get
                Return getBool("SegHatchVisible1", True)
            End Get
            Set(value As Boolean)
                setVal("SegHatchVisible1", value)
            End Set
        End Property
        <Category("Schraffur")>
        Public Property SegHatchVisible2 As Boolean
            Get
                Return getBool("SegHatchVisible2", True)
            End Get
            Set(value As Boolean)
                setVal("SegHatchVisible2", value)
            End Set
        End Property
        ''' <summary>
        ''' Free text; no path or file check is made here.
        ''' </summary>
        <Category("Exchange")>
        Public Property ShpExchange_ShapeFileName As String
            Get
                Return getStr("ShpExchange_ShapeFileName", "")
            End Get
            Set(value As String)
                setVal("ShpExchange_ShapeFileName", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_AnnoDisplayScaleFilter As String
            Get
                Return getStr("ShpIn_AnnoDisplayScaleFilter", "")
            End Get
            Set(value As String)
                setVal("ShpIn_AnnoDisplayScaleFilter", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_AnnoScale As String
            Get
                Return getStr("ShpIn_AnnoScale", "")
            End Get
            Set(value As String)
                setVal("ShpIn_AnnoScale", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_AttributesEval As String
            Get
                Return getStr("ShpIn_AttributesEval", "")
            End Get
            Set(value As String)
                setVal("ShpIn_AttributesEval", value)
            End Set
        End Property
        ''' <summary>
        ''' A Boolean defaulting to False; the remaining Exchange properties are plain text.
        ''' </summary>
        <Category("Exchange")>
        Public Property ShpIn_DispAbs_AsAnnoPosition As Boolean
            Get
                Return getBool("ShpIn_DispAbs_AsAnnoPosition", False)
            End Get
            Set(value As Boolean)
                setVal("ShpIn_DispAbs_AsAnnoPosition", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_DispAbsXEval As String
            Get
                Return getStr("ShpIn_DispAbsXEval", "")
            End Get
            Set(value As String)
                setVal("ShpIn_DispAbsXEval", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_DispAbsYEval As String
            Get
                Return getStr("ShpIn_DispAbsYEval", "")
            End Get
            Set(value As String)
                setVal("ShpIn_DispAbsYEval", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_ObjectIdEval As String
            Get
                Return getStr("ShpIn_ObjectIdEval", "")
            End Get
            Set(value As String)
                setVal("ShpIn_ObjectIdEval", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpIn_RotationEval As String
            Get
                Return getStr("ShpIn_RotationEval", "")
            End Get
            Set(value As String)
                setVal("ShpIn_RotationEval", value)
            End Set
        End Property
        <Category("Exchange")>
        Public Property ShpOut_AttributesEval As String
            Get
                Return getStr("ShpOut_AttributesEval", "")
            End Get
            Set(value As String)
                setVal("ShpOut_AttributesEval", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0; commas and points are both accepted.
        ''' </summary>
        <Category("Symbole")>
        Public Property SymbVertexEnd_Angle As Double
            Get
                Return getDbl("SymbVertexEnd_Angle", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexEnd_Angle", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to EQUAL_TO_SEGMENT. The setter stores the member name. A stored number is
        ''' accepted even without a matching member, while an unknown name reads as the default. The
        ''' CType unboxes the result of getEnum.
        ''' </summary>
        <Category("Symbole")>
        Public Property SymbVertexEnd_AngleType As SymbVertexAngleMode
            Get
                Return CType(getEnum("SymbVertexEnd_AngleType", GetType(SymbVertexAngleMode), SymbVertexAngleMode.EQUAL_TO_SEGMENT), SymbVertexAngleMode)
            End Get
            Set(value As SymbVertexAngleMode)
                setVal("SymbVertexEnd_AngleType", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexEnd_BlockName As String
            Get
                Return getStr("SymbVertexEnd_BlockName", "")
            End Get
            Set(value As String)
                setVal("SymbVertexEnd_BlockName", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexEnd_DistFromEnd As Double
            Get
                Return getDbl("SymbVertexEnd_DistFromEnd", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexEnd_DistFromEnd", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 1, like SymbVertexStart_Scale.
        ''' </summary>
        <Category("Symbole")>
        Public Property SymbVertexEnd_Scale As Double
            Get
                Return getDbl("SymbVertexEnd_Scale", 1)
            End Get
            Set(value As Double)
                setVal("SymbVertexEnd_Scale", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexEnd_SegMinAngle As Double
            Get
                Return getDbl("SymbVertexEnd_SegMinAngle", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexEnd_SegMinAngle", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexEnd_SegMinSize As Double
            Get
                Return getDbl("SymbVertexEnd_SegMinSize", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexEnd_SegMinSize", value)
            End Set
        End Property
        ''' <summary>
        ''' Defaults to ALIGN_ALWAYS. Names are matched without regard to case, so "align_always" is
        ''' also read correctly.
        ''' </summary>
        <Category("Symbole")>
        Public Property SymbVertexEnd_SymbAlignment As SymbAlignment
            Get
                Return CType(getEnum("SymbVertexEnd_SymbAlignment", GetType(SymbAlignment), SymbAlignment.ALIGN_ALWAYS), SymbAlignment)
            End Get
            Set(value As SymbAlignment)
                setVal("SymbVertexEnd_SymbAlignment", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexStart_Angle As Double
            Get
                Return getDbl("SymbVertexStart_Angle", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexStart_Angle", value)
            End Set
        End Property
        ''' <summary>
        ''' Parsed like SymbVertexEnd_AngleType but from its own row, so start and end can differ.
        ''' </summary>
        <Category("Symbole")>
        Public Property SymbVertexStart_AngleType As SymbVertexAngleMode
            Get
                Return CType(getEnum("SymbVertexStart_AngleType", GetType(SymbVertexAngleMode), SymbVertexAngleMode.EQUAL_TO_SEGMENT), SymbVertexAngleMode)
            End Get
            Set(value As SymbVertexAngleMode)
                setVal("SymbVertexStart_AngleType", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexStart_BlockName As String
            Get
                Return getStr("SymbVertexStart_BlockName", "")
            End Get
            Set(value As String)
                setVal("SymbVertexStart_BlockName", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexStart_DistFromStart As Double
            Get
                Return getDbl("SymbVertexStart_DistFromStart", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexStart_DistFromStart", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexStart_Scale As Double
            Get
                Return getDbl("SymbVertexStart_Scale", 1)
            End Get
            Set(value As Double)
                setVal("SymbVertexStart_Scale", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexStart_SegMinAngle As Double
            Get
                Return getDbl("SymbVertexStart_SegMinAngle", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexStart_SegMinAngle", value)
            End Set
        End Property
        <Category("Symbole")>
        Public Property SymbVertexStart_SegMinSize As Double
            Get
                Return getDbl("SymbVertexStart_SegMinSize", 0)
            End Get
            Set(value As Double)
                setVal("SymbVertexStart_SegMinSize", value)
            End Set
        End Property
        ''' <summary>
        ''' Parsed like SymbVertexEnd_SymbAlignment, with the same ALIGN_ALWAYS default.
        ''' </summary>
        <Category("Symbole")>
        Public Property SymbVertexStart_SymbAlignment As SymbAlignment
            Get
                Return CType(getEnum("SymbVertexStart_SymbAlignment", GetType(SymbAlignment), SymbAlignment.ALIGN_ALWAYS), SymbAlignment)
            End Get
            Set(value As SymbAlignment)
                setVal("SymbVertexStart_SymbAlignment", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0.
        ''' </summary>
        <Category("Text")>
        Public Property TextHeight As Double
            Get
                Return getDbl("TextHeight", 0)
            End Get
            Set(value As Double)
                setVal("TextHeight", value)
            End Set
        End Property
        <Category("Text")>
        Public Property TextHorizontalAlignment As String
            Get
                Return getStr("TextHorizontalAlignment", "")
            End Get
            Set(value As String)
                setVal("TextHorizontalAlignment", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer defaulting to 0; "1,6" reads as 2.
        ''' </summary>
        <Category("Text")>
        Public Property TextLesbar As Integer
            Get
                Return getInt("TextLesbar", 0)
            End Get
            Set(value As Integer)
                setVal("TextLesbar", value)
            End Set
        End Property
        <Category("Text")>
        Public Property TextStyle As String
            Get
                Return getStr("TextStyle", "")
            End Get
            Set(value As String)
                setVal("TextStyle", value)
            End Set
        End Property
        ''' <summary>
        ''' Returned exactly as stored, spaces included.
        ''' </summary>
        <Category("Text")>
        Public Property TextValue As String
            Get
                Return getStr("TextValue", "")
            End Get
            Set(value As String)
                setVal("TextValue", value)
            End Set
        End Property
        <Category("Text")>
        Public Property TextVerticalAlignment As String
            Get
                Return getStr("TextVerticalAlignment", "")
            End Get
            Set(value As String)
                setVal("TextVerticalAlignment", value)
            End Set
        End Property
        <Category("3D")>
        Public Property ThreeDBaseHeightAddValueStr As String
            Get
                Return getStr("ThreeDBaseHeightAddValueStr", "")
            End Get
            Set(value As String)
                setVal("ThreeDBaseHeightAddValueStr", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer defaulting to 0, rounded from any fractional text.
        ''' </summary>
        <Category("3D")>
        Public Property ThreeDBaseHeightType As Integer
            Get
                Return getInt("ThreeDBaseHeightType", 0)
            End Get
            Set(value As Integer)
                setVal("ThreeDBaseHeightType", value)
            End Set
        End Property
        <Category("3D")>
        Public Property ThreeDBlockZScaleStr As String
            Get
                Return getStr("ThreeDBlockZScaleStr", "")
            End Get
            Set(value As String)
                setVal("ThreeDBlockZScaleStr", value)
            End Set
        End Property
        <Category("3D")>
        Public Property ThreeDExtrusionHeightStr As String
            Get
                Return getStr("ThreeDExtrusionHeightStr", "")
            End Get
            Set(value As String)
                setVal("ThreeDExtrusionHeightStr", value)
            End Set
        End Property
        <Category("Annotation")>
        Public Property TxtBorderScaleMultiplierAtt As String
            Get
                Return getStr("TxtBorderScaleMultiplierAtt", "")
            End Get
            Set(value As String)
                setVal("TxtBorderScaleMultiplierAtt", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double defaulting to 0; text such as "0,25" reads as 0.25.
        ''' </summary>
        <Category("Linie")>
        Public Property Width As Double
            Get
                Return getDbl("Width", 0)
            End Get
            Set(value As Double)
                setVal("Width", value)
            End Set
        End Property
        ''' <summary>
        ''' Kept verbatim as text, like the other formula and Eval properties; nothing in this class
        ''' evaluates it.
        ''' </summary>
        <Category("Linie")>
        Public Property WidthMultiplyFormula As String
            Get
                Return getStr("WidthMultiplyFormula", "")
            End Get
            Set(value As String)
                setVal("WidthMultiplyFormula", value)
            End Set
        End Property
    End Class

    End Class
End Namespace
