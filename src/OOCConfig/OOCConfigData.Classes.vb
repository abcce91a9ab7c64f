Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor

Namespace OOCConfig
    Partial Public Class OOCConfigData

#Region "Enums"
        ''' <summary>
        ''' Values of OOCTheme.DefThemeTypeVID: 1 point, 2 line, 3 area.
        ''' </summary>
        Public Enum OOCThemeType
            Point = 1
            Line = 2
            Area = 3
        End Enum
        Public Enum OOCThemeGeomType
            tgtPoint = 1
        End Enum
        ''' <summary>
        ''' How a symbol at a line vertex is turned to the side of the line.
        ''' </summary>
        Public Enum SymbAlignment
            ALIGN_ALWAYS = 0
            ALIGN_INNER_FIX = 1
            ALIGN_OUTER_FIX = 2
            ALIGN_LEFT_FIX = 3
            ALIGN_RIGHT_FIX = 4
        End Enum
        ''' <summary>
        ''' Angle of a symbol at a line vertex.
        ''' </summary>
        Public Enum SymbVertexAngleMode
            EQUAL_TO_SEGMENT = 0
            IN_HALF_OF_ADJOINING = 1
            EQUAL_TO_OTHER_OBJECT = 2
        End Enum
        Public Class OOCDynamic
            ''' <summary>
            ''' DefThemeTypeVID as the drop actions read it: 1 point/annotation, 2 line, 3 area,
            ''' 4 area taken from FDO polygons.
            ''' </summary>
            Public Enum DefThemeTypeVIDEnum
                Annotation = 1
                Line1D = 2
                Area = 3
                FDO_POLYGON = 4
            End Enum
        End Class
#End Region

#Region "Base"
        ''' <summary>
        ''' Sets a field of a configuration item from a property setter; a new value marks the item changed.
        ''' </summary>
        Private Shared Sub setTracked(Of T)(ByRef Field As T, Value As T, ByRef Changed As Boolean)
            If Not EqualityComparer(Of T).Default.Equals(Value, Field) Then Changed = True
            Field = Value
        End Sub
        ''' <summary>
        ''' As setTracked for text fields: Nothing is stored as "".
        ''' </summary>
        Private Shared Sub setTracked(ByRef Field As String, Value As String, ByRef Changed As Boolean)
            If Value Is Nothing Then Value = ""
            If Value <> Field Then Changed = True
            Field = Value
        End Sub
        ''' <summary>
        ''' ID, name and description of every configuration item. Setting Name or Description
        ''' marks the item as changed, so SaveAll writes it.
        ''' </summary>
        Public Class OOCBaseClass
            Protected pID As Integer = -1
            Protected pName As String = ""
            Protected pDescription As String = ""
            Friend pChanged As Boolean = False

            Public ReadOnly Property ID As Integer
                Get
                    Return pID
                End Get
            End Property
            Public Property Name As String
                Get
                    Return pName
                End Get
                Set(value As String)
                    setTracked(pName, value, pChanged)
                End Set
            End Property
            Public Property Description As String
                Get
                    Return pDescription
                End Get
                Set(value As String)
                    setTracked(pDescription, value, pChanged)
                End Set
            End Property
        End Class
#End Region

#Region "Theme"
        Public Class OOCTheme
            Inherits OOCBaseClass

            ''' <summary>
            ''' Geometry types as the kernel's theme Type holds them.
            ''' </summary>
            Public Enum OOCGeomType
                OOCNode = 0
                OOCPoint = 1
                OOCPolyLine = 2
                OOCPolygon = 3
            End Enum
            Public Enum OOCThemeBaseVID
                Point = 1
                Line = 2
                Polygon = 3
            End Enum
            ''' <summary>
            ''' Kernel theme types beyond the three geometry types.
            ''' </summary>
            Public Enum eThemeType
                Geomap = 5
            End Enum

            Private Shared pTempThemePoly As OOCTheme

            Private pConfigData As OOCConfigData
            Private pDefThemeTypeVID As Integer = OOCThemeType.Area
            Private pDefaultObjectVID As Integer = -1
            Private pOOCLayerName As String = ""
            Friend pSortOrder As Integer = 0

            Friend Sub New(ConfigData As OOCConfigData, ID As Integer, Name As String, Description As String, DefThemeTypeVID As Integer, DefaultObjectVID As Integer, OOCLayerName As String)
                pConfigData = ConfigData
                pID = ID
                pName = Name
                pDescription = Description
                pDefThemeTypeVID = DefThemeTypeVID
                pDefaultObjectVID = DefaultObjectVID
                pOOCLayerName = OOCLayerName
            End Sub

            ''' <summary>
            ''' The kernel's temporary polygon theme used while FDO polygons are split into a
            ''' theme. It is not part of the configuration collections.
            ''' </summary>
            <Browsable(False)>
            Public Shared ReadOnly Property TempThemePoly As OOCTheme
                Get
                    If pTempThemePoly Is Nothing Then pTempThemePoly = New OOCTheme(Nothing, -999, "TempThemePoly", "temporary polygon theme", OOCThemeType.Area, -1, "OOC_TEMP_POLY")
                    Return pTempThemePoly
                End Get
            End Property

            ''' <summary>
            ''' 1 point, 2 line, 3 area (OOCThemeType).
            ''' </summary>
            Public Property DefThemeTypeVID As Integer
                Get
                    Return pDefThemeTypeVID
                End Get
                Set(value As Integer)
                    setTracked(pDefThemeTypeVID, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' ID of the object islands and de-dedicated areas of this theme get; -1 for none.
            ''' </summary>
            Public Property DefaultObjectVID As Integer
                Get
                    Return pDefaultObjectVID
                End Get
                Set(value As Integer)
                    setTracked(pDefaultObjectVID, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' The meta record of DefThemeTypeVID (a record without name if the meta database
            ''' does not know the type).
            ''' </summary>
            <Browsable(False)>
            Public ReadOnly Property OOCDefThemeType As OOCDefThemeType
                Get
                    If pConfigData IsNot Nothing AndAlso pConfigData.DefThemeTypeColl.Contains(pDefThemeTypeVID.ToString) Then
                        Return CType(pConfigData.DefThemeTypeColl(pDefThemeTypeVID.ToString), OOCDefThemeType)
                    End If
                    Return New OOCDefThemeType(pDefThemeTypeVID, "", "")
                End Get
            End Property
            <Browsable(False)>
            Public ReadOnly Property DefaultObject As OOCObject
                Get
                    If pConfigData Is Nothing OrElse pDefaultObjectVID < 0 Then Return Nothing
                    If Not pConfigData.OOCObjectColl.Contains(pDefaultObjectVID.ToString) Then Return Nothing
                    Dim tObj As OOCObject = CType(pConfigData.OOCObjectColl(pDefaultObjectVID.ToString), OOCObject)
                    If tObj.ThemeVID <> pID Then Return Nothing
                    Return tObj
                End Get
            End Property
            ''' <summary>
            ''' Layer of the theme's GIS geometry.
            ''' </summary>
            Public Property OOCLayerName As String
                Get
                    Return pOOCLayerName
                End Get
                Set(value As String)
                    setTracked(pOOCLayerName, value, pChanged)
                End Set
            End Property
        End Class
#End Region

#Region "Object"
        ''' <summary>
        ''' A configured object of a theme with its attribute definitions, default sub-objects and
        ''' draw functions. Clone gives a copy whose attribute values and sub-objects can be set
        ''' without touching the configuration.
        ''' </summary>
        Public Class OOCObject
            Inherits OOCBaseClass

            Private Shared pTempObjectIsland As OOCObject
            Private Shared pTempObjectPolyAssigned As OOCObject

            Private pConfigData As OOCConfigData
            Private pThemeVID As Integer
            Private pTheme As OOCTheme
            Private pHoldsSubObjectsSameTheme As Boolean
            Private pHoldsSubObjectsOtherThemes As Boolean
            Friend pSortOrder As Integer = 0
            Friend pAttributeColl As New Collection
            Friend pDrawFuncColl As New Collection
            Private pSubObjects As Collection
            Private pNode As TreeNode

            Friend Sub New(ConfigData As OOCConfigData, ID As Integer, ThemeVID As Integer, Name As String, Description As String, HoldsSubObjectsSameTheme As Boolean, HoldsSubObjectsOtherThemes As Boolean)
                pConfigData = ConfigData
                pID = ID
                pThemeVID = ThemeVID
                pName = Name
                pDescription = Description
                pHoldsSubObjectsSameTheme = HoldsSubObjectsSameTheme
                pHoldsSubObjectsOtherThemes = HoldsSubObjectsOtherThemes
            End Sub

            Private Shared Function createTempObject(ID As Integer, Name As String) As OOCObject
                Dim tObj As New OOCObject(Nothing, ID, OOCTheme.TempThemePoly.ID, Name, Name, False, False)
                tObj.pTheme = OOCTheme.TempThemePoly
                Return tObj
            End Function
            ''' <summary>
            ''' Temporary island object on TempThemePoly.
            ''' </summary>
            <Browsable(False)>
            Public Shared ReadOnly Property TempObjectIsland As OOCObject
                Get
                    If pTempObjectIsland Is Nothing Then pTempObjectIsland = createTempObject(-998, "Island")
                    Return pTempObjectIsland
                End Get
            End Property
            ''' <summary>
            ''' Temporary assigned polygon object on TempThemePoly.
            ''' </summary>
            <Browsable(False)>
            Public Shared ReadOnly Property TempObjectPolyAssigned As OOCObject
                Get
                    If pTempObjectPolyAssigned Is Nothing Then pTempObjectPolyAssigned = createTempObject(-997, "PolyAssigned")
                    Return pTempObjectPolyAssigned
                End Get
            End Property

            <Browsable(False)>
            Public ReadOnly Property OOCConfigData As OOCConfigData
                Get
                    Return pConfigData
                End Get
            End Property
            Public ReadOnly Property ThemeVID As Integer
                Get
                    Return pThemeVID
                End Get
            End Property
            <Browsable(False)>
            Public ReadOnly Property OOCTheme As OOCTheme
                Get
                    If pTheme Is Nothing AndAlso pConfigData IsNot Nothing AndAlso pConfigData.OOCThemeColl.Contains(pThemeVID.ToString) Then
                        pTheme = CType(pConfigData.OOCThemeColl(pThemeVID.ToString), OOCTheme)
                    End If
                    Return pTheme
                End Get
            End Property
            Public Property HoldsSubObjectsSameTheme As Boolean
                Get
                    Return pHoldsSubObjectsSameTheme
                End Get
                Set(value As Boolean)
                    setTracked(pHoldsSubObjectsSameTheme, value, pChanged)
                End Set
            End Property
            Public Property HoldsSubObjectsOtherThemes As Boolean
                Get
                    Return pHoldsSubObjectsOtherThemes
                End Get
                Set(value As Boolean)
                    setTracked(pHoldsSubObjectsOtherThemes, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' The tree node OOCObjectsToTree made for this object last.
            ''' </summary>
            <Browsable(False)>
            Public Property Node As TreeNode
                Get
                    Return pNode
                End Get
                Set(value As TreeNode)
                    pNode = value
                End Set
            End Property

            ''' <summary>
            ''' Attribute definitions (OOCObjectAttribute), the theme's global ones first, keyed
            ''' "TORTERIOKey_" and the name. ReRead reads them again from the configuration
            ''' database.
            ''' </summary>
            Public ReadOnly Property OOCAttributeColl(Optional ReRead As Boolean = False) As Collection
                Get
                    If ReRead AndAlso pConfigData IsNot Nothing Then pConfigData.readObjectAttributes(Me)
                    Return pAttributeColl
                End Get
            End Property
            ''' <summary>
            ''' Number of attributes that come from the theme (global attributes) and not from
            ''' the object itself.
            ''' </summary>
            Public ReadOnly Property OOCAttributesGlobalCount(Optional ReRead As Boolean = False) As Integer
                Get
                    Dim tCount As Integer = 0
                    For Each tAtt As OOCObjectAttribute In OOCAttributeColl(ReRead)
                        If tAtt.IsGlobal Then tCount += 1
                    Next
                    Return tCount
                End Get
            End Property
            ''' <summary>
            ''' Draw functions (OOCObjectDrawFunc) keyed by their ID. ReRead reads them again from
            ''' the configuration database.
            ''' </summary>
            Public ReadOnly Property OOCDrawFuncColl(Optional ReRead As Boolean = False) As Collection
                Get
                    If ReRead AndAlso pConfigData IsNot Nothing Then pConfigData.readObjectDrawFuncs(Me)
                    Return pDrawFuncColl
                End Get
            End Property
            ''' <summary>
            ''' Sub-objects (OOCObject copies) of a composed object, in order; Nothing when the
            ''' object holds none.
            ''' </summary>
            <Browsable(False)>
            Public Property OOCSubObjects As Collection
                Get
                    Return pSubObjects
                End Get
                Set(value As Collection)
                    pSubObjects = value
                End Set
            End Property

            ''' <summary>
            ''' Sets every attribute's ValDefault back to the configured default.
            ''' </summary>
            Public Sub resetAttValues()
                For Each tAtt As OOCObjectAttribute In pAttributeColl
                    tAtt.resetValue()
                Next
                If pSubObjects IsNot Nothing Then
                    For Each tSub As OOCObject In pSubObjects
                        tSub.resetAttValues()
                    Next
                End If
            End Sub

            ''' <summary>
            ''' A copy with its own attribute definitions (same values) and its own sub-object
            ''' list. Theme, draw functions and tree node are shared.
            ''' </summary>
            Public Function Clone() As OOCObject
                Dim tObj As New OOCObject(pConfigData, pID, pThemeVID, pName, pDescription, pHoldsSubObjectsSameTheme, pHoldsSubObjectsOtherThemes)
                tObj.pTheme = pTheme
                tObj.pSortOrder = pSortOrder
                tObj.pDrawFuncColl = pDrawFuncColl
                tObj.pNode = pNode
                For Each tAtt As OOCObjectAttribute In pAttributeColl
                    tObj.pAttributeColl.Add(tAtt.Clone, "TORTERIOKey_" & tAtt.Item("Name").ToString)
                Next
                If pSubObjects IsNot Nothing Then
                    tObj.pSubObjects = New Collection
                    For Each tSub As OOCObject In pSubObjects
                        tObj.pSubObjects.Add(tSub.Clone)
                    Next
                End If
                Return tObj
            End Function

            Public Overrides Function ToString() As String
                Return pName
            End Function

            ''' <summary>
            ''' Namespace of the auto-assign attribute definitions "ID(Name:=Value)"; imported only.
            ''' </summary>
            Public NotInheritable Class OOCAttDef
            End Class
        End Class
#End Region

#Region "Attribute, DispScale, DefDrawFunc"
        ''' <summary>
        ''' One attribute definition. Fields (Item): ID, Name, Description, ValType (.NET type
        ''' name), ValDefault, ValList (";"-separated choices), IsConstant.
        ''' </summary>
        Public Class OOCObjectAttribute
            Inherits TORTERIOTypeDesc

            Private pValDefaultOrig As String
            Friend pChanged As Boolean = False
            Friend IsGlobal As Boolean
            Friend ThemeVID As Integer = -1
            Friend ObjectVID As Integer = -1
            Friend SortOrder As Integer = 0

            Friend Sub New(ID As Integer, Name As String, Description As String, ValType As String, ValDefault As String, ValList As String, IsConstant As Boolean)
                AddProperty(Name:="ID", DisplayName:="ID", PropertyType:=GetType(Integer), Description:="ID der Attributdefinition", Value:=ID, Category:="Attribut")
                AddProperty(Name:="Name", DisplayName:="Name", PropertyType:=GetType(String), Description:="Attributname", Value:=Name, Category:="Attribut")
                AddProperty(Name:="Description", DisplayName:="Description", PropertyType:=GetType(String), Description:="Beschreibung (\n für Zeilenumbruch)", Value:=Description, Category:="Attribut")
                AddProperty(Name:="ValType", DisplayName:="ValType", PropertyType:=GetType(String), Description:="Datentyp (.NET-Typname, z.B. System.String)", Value:=ValType, Category:="Attribut")
                AddProperty(Name:="ValDefault", DisplayName:="ValDefault", PropertyType:=GetType(String), Description:="Vorgabewert", Value:=ValDefault, Category:="Attribut")
                AddProperty(Name:="ValList", DisplayName:="ValList", PropertyType:=GetType(String), Description:="Auswahlliste, durch ';' getrennt", Value:=ValList, Category:="Attribut")
                AddProperty(Name:="IsConstant", DisplayName:="IsConstant", PropertyType:=GetType(Boolean), Description:="Konstante (nicht editierbar)", Value:=IsConstant, Category:="Attribut")
                pValDefaultOrig = ValDefault
            End Sub

            Friend Sub resetValue()
                Me("ValDefault") = pValDefaultOrig
            End Sub
            ''' <summary>
            ''' Takes the current ValDefault as the configured default (after saving).
            ''' </summary>
            Friend Sub acceptValue()
                pValDefaultOrig = Me("ValDefault").ToString
            End Sub

            Friend Function Clone() As OOCObjectAttribute
                Dim tAtt As New OOCObjectAttribute(CInt(Me("ID")), Me("Name").ToString, Me("Description").ToString, Me("ValType").ToString, Me("ValDefault").ToString, Me("ValList").ToString, CBool(Me("IsConstant")))
                tAtt.pValDefaultOrig = pValDefaultOrig
                tAtt.IsGlobal = IsGlobal
                tAtt.ThemeVID = ThemeVID
                tAtt.ObjectVID = ObjectVID
                tAtt.SortOrder = SortOrder
                Return tAtt
            End Function

            Public Overrides Function ToString() As String
                Return Me("Name").ToString
            End Function
        End Class

        ''' <summary>
        ''' A display scale. Fields (Item): ID, DispScale (scale denominator), Name.
        ''' </summary>
        Public Class OOCDispScale
            Inherits TORTERIOTypeDesc

            Friend Sub New(ID As Integer, DispScale As Double, Name As String)
                AddProperty(Name:="ID", DisplayName:="ID", PropertyType:=GetType(Integer), Description:="ID des Maßstabs", Value:=ID, Category:="Maßstab")
                AddProperty(Name:="DispScale", DisplayName:="DispScale", PropertyType:=GetType(Double), Description:="Maßstabszahl, z.B. 1000 für 1:1000", Value:=DispScale, Category:="Maßstab")
                AddProperty(Name:="Name", DisplayName:="Name", PropertyType:=GetType(String), Description:="Bezeichnung", Value:=Name, Category:="Maßstab")
            End Sub

            Public Overrides Function ToString() As String
                Return Me("Name").ToString
            End Function
        End Class

        ''' <summary>
        ''' A theme type from the meta database. Fields (Item): ID (the DefThemeTypeVID), Name,
        ''' Description.
        ''' </summary>
        Public Class OOCDefThemeType
            Inherits TORTERIOTypeDesc

            Friend Sub New(ID As Integer, Name As String, Description As String)
                AddProperty(Name:="ID", DisplayName:="ID", PropertyType:=GetType(Integer), Description:="ID des Thementyps", Value:=ID, Category:="Thementyp")
                AddProperty(Name:="Name", DisplayName:="Name", PropertyType:=GetType(String), Description:="Name des Thementyps", Value:=Name, Category:="Thementyp")
                AddProperty(Name:="Description", DisplayName:="Description", PropertyType:=GetType(String), Description:="Beschreibung", Value:=Description, Category:="Thementyp")
            End Sub

            Public Overrides Function ToString() As String
                Return Me("Name").ToString
            End Function
        End Class

        ''' <summary>
        ''' Definition of a draw function from the meta database. Fields (Item): ID, Name,
        ''' Description, PropsSubType (name of the property subtype class).
        ''' </summary>
        Public Class OOCDefDrawFunc
            Inherits TORTERIOTypeDesc

            Friend Sub New(ID As Integer, Name As String, Description As String, PropsSubType As String)
                AddProperty(Name:="ID", DisplayName:="ID", PropertyType:=GetType(Integer), Description:="ID der Zeichenfunktionsdefinition", Value:=ID, Category:="Zeichenfunktion")
                AddProperty(Name:="Name", DisplayName:="Name", PropertyType:=GetType(String), Description:="Name der Zeichenfunktion", Value:=Name, Category:="Zeichenfunktion")
                AddProperty(Name:="Description", DisplayName:="Description", PropertyType:=GetType(String), Description:="Beschreibung", Value:=Description, Category:="Zeichenfunktion")
                AddProperty(Name:="PropsSubType", DisplayName:="PropsSubType", PropertyType:=GetType(String), Description:="Eigenschaftstyp", Value:=PropsSubType, Category:="Zeichenfunktion")
            End Sub

            Public Overrides Function ToString() As String
                Return Me("Name").ToString
            End Function
        End Class
#End Region

#Region "DispRep"
        ''' <summary>
        ''' A display representation: a set of draw functions drawn at one scale for a list of
        ''' themes. IsForExchange marks the ones used only for shape exchange.
        ''' </summary>
        Public Class OOCDispRep
            Inherits OOCBaseClass

            Private pConfigData As OOCConfigData
            Private pDispScaleVID As Integer
            Private pIsForExchange As Boolean
            Friend pSortOrder As Integer = 0
            Friend pThemeIDs As New List(Of Integer)

            Friend Sub New(ConfigData As OOCConfigData, ID As Integer, Name As String, Description As String, DispScaleVID As Integer, IsForExchange As Boolean)
                pConfigData = ConfigData
                pID = ID
                pName = Name
                pDescription = Description
                pDispScaleVID = DispScaleVID
                pIsForExchange = IsForExchange
            End Sub

            Public Property DispScaleVID As Integer
                Get
                    Return pDispScaleVID
                End Get
                Set(value As Integer)
                    setTracked(pDispScaleVID, value, pChanged)
                End Set
            End Property
            <Browsable(False)>
            Public ReadOnly Property OOCDispScale As OOCDispScale
                Get
                    If pConfigData Is Nothing OrElse Not pConfigData.OOCDispScaleColl.Contains(pDispScaleVID.ToString) Then Return Nothing
                    Return CType(pConfigData.OOCDispScaleColl(pDispScaleVID.ToString), OOCDispScale)
                End Get
            End Property
            Public Property IsForExchange As Boolean
                Get
                    Return pIsForExchange
                End Get
                Set(value As Boolean)
                    setTracked(pIsForExchange, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' The themes (OOCTheme) this representation draws, keyed by theme ID. ReRead reads
            ''' the list again from the configuration database.
            ''' </summary>
            Public ReadOnly Property OOCThemesColl(Optional ReRead As Boolean = False) As Collection
                Get
                    If ReRead AndAlso pConfigData IsNot Nothing Then pConfigData.readDispRepThemes(Me)
                    Dim tColl As New Collection
                    If pConfigData Is Nothing Then Return tColl
                    For Each tID As Integer In pThemeIDs
                        If pConfigData.OOCThemeColl.Contains(tID.ToString) AndAlso Not tColl.Contains(tID.ToString) Then
                            tColl.Add(pConfigData.OOCThemeColl(tID.ToString), tID.ToString)
                        End If
                    Next
                    Return tColl
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return pName
            End Function
        End Class
#End Region

#Region "DrawFunc"
        ''' <summary>
        ''' One draw function of an object in one display representation. OOCDefDrawFunc names
        ''' the routine (Item("Name"): PLine, Band, FillSingle, SetBlock, ...), OOCDrawFuncPropsA
        ''' holds its properties, OOCDrawFuncPropsSubType is an instance of the property subtype
        ''' class the definition names.
        ''' </summary>
        Public Class OOCObjectDrawFunc
            Private pConfigData As OOCConfigData
            Private pID As Integer
            Private pObject As OOCObject
            Private pDispReprVID As Integer
            Private pDefDrawFunc As OOCDefDrawFunc
            Private pDescription As String = ""
            Private pIsNeighbourDepending As Boolean
            Private pGridTxt As String = ""
            Private pIsErased As Boolean
            Private pPropsA As OOCObjectDrawFuncPropA
            Private pPropsSubType As OOCObjectDrawFuncProps
            Friend pSortOrder As Integer = 0
            Friend pChanged As Boolean = False

            Friend Sub New(ConfigData As OOCConfigData, ID As Integer, OOCObject As OOCObject, DispReprVID As Integer, DefDrawFunc As OOCDefDrawFunc, Description As String, IsNeighbourDepending As Boolean, GridTxt As String, IsErased As Boolean)
                pConfigData = ConfigData
                pID = ID
                pObject = OOCObject
                pDispReprVID = DispReprVID
                pDescription = Description
                pIsNeighbourDepending = IsNeighbourDepending
                pGridTxt = GridTxt
                pIsErased = IsErased
                setDefDrawFunc(DefDrawFunc)
                pPropsA = New OOCObjectDrawFuncPropA(ConfigData, Me)
            End Sub

            Private Sub setDefDrawFunc(DefDrawFunc As OOCDefDrawFunc)
                pDefDrawFunc = DefDrawFunc
                pPropsSubType = OOCObjectDrawFuncProps.create(If(DefDrawFunc Is Nothing, "", DefDrawFunc("PropsSubType").ToString))
            End Sub

            Public ReadOnly Property ID As Integer
                Get
                    Return pID
                End Get
            End Property
            <Browsable(False)>
            Public ReadOnly Property OOCObject As OOCObject
                Get
                    Return pObject
                End Get
            End Property
            ''' <summary>
            ''' ID of the display representation.
            ''' </summary>
            Public Property DispReprVID As Integer
                Get
                    Return pDispReprVID
                End Get
                Set(value As Integer)
                    setTracked(pDispReprVID, value, pChanged)
                End Set
            End Property
            <Browsable(False)>
            Public ReadOnly Property OOCDispRep As OOCDispRep
                Get
                    If pConfigData Is Nothing OrElse Not pConfigData.OOCDispRepColl.Contains(pDispReprVID.ToString) Then Return Nothing
                    Return CType(pConfigData.OOCDispRepColl(pDispReprVID.ToString), OOCDispRep)
                End Get
            End Property
            <Browsable(False)>
            Public ReadOnly Property OOCDefDrawFunc As OOCDefDrawFunc
                Get
                    Return pDefDrawFunc
                End Get
            End Property
            ''' <summary>
            ''' Name of the draw function definition; setting it picks another definition from the
            ''' meta database.
            ''' </summary>
            Public Property DefDrawFuncName As String
                Get
                    If pDefDrawFunc Is Nothing Then Return ""
                    Return pDefDrawFunc("Name").ToString
                End Get
                Set(value As String)
                    If pConfigData Is Nothing Then Exit Property
                    Dim tDef As OOCDefDrawFunc = pConfigData.getDefDrawFuncByName(value)
                    If tDef Is Nothing Then Throw New ArgumentException("Zeichenfunktion '" & value & "' unbekannt")
                    If Not tDef Is pDefDrawFunc Then pChanged = True
                    setDefDrawFunc(tDef)
                End Set
            End Property
            <Browsable(False)>
            Public ReadOnly Property OOCDrawFuncPropsSubType As OOCObjectDrawFuncProps
                Get
                    Return pPropsSubType
                End Get
            End Property
            Public ReadOnly Property OOCDrawFuncPropsA As OOCObjectDrawFuncPropA
                Get
                    Return pPropsA
                End Get
            End Property
            Public Property Description As String
                Get
                    Return pDescription
                End Get
                Set(value As String)
                    setTracked(pDescription, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' Drawn again when neighbouring geometry changes.
            ''' </summary>
            Public Property isNeighbourDepending As Boolean
                Get
                    Return pIsNeighbourDepending
                End Get
                Set(value As Boolean)
                    setTracked(pIsNeighbourDepending, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' Text shown for this draw function in exchange grids.
            ''' </summary>
            Public Property GridTxt As String
                Get
                    Return pGridTxt
                End Get
                Set(value As String)
                    setTracked(pGridTxt, value, pChanged)
                End Set
            End Property
            ''' <summary>
            ''' Switched off draw functions stay configured but are not drawn.
            ''' </summary>
            Public Property IsErased As Boolean
                Get
                    Return pIsErased
                End Get
                Set(value As Boolean)
                    setTracked(pIsErased, value, pChanged)
                End Set
            End Property

            Public Overrides Function ToString() As String
                Return DefDrawFuncName & " (" & pDispReprVID.ToString & ")"
            End Function
        End Class

        ''' <summary>
        ''' Base of the draw-function property subtypes; the drawing code tells the kinds apart
        ''' by the instance's type.
        ''' </summary>
        Public Class OOCObjectDrawFuncProps
            ''' <summary>
            ''' Instance of the nested subtype class named SubTypeName (e.g.
            ''' "OOCObjectDrawFuncProps_PLine"); the base class for an empty or unknown name.
            ''' </summary>
            Friend Shared Function create(SubTypeName As String) As OOCObjectDrawFuncProps
                If SubTypeName IsNot Nothing AndAlso SubTypeName.Trim.Length > 0 Then
                    Dim tType As Type = GetType(OOCConfigData).GetNestedType(SubTypeName.Trim)
                    If tType IsNot Nothing AndAlso GetType(OOCObjectDrawFuncProps).IsAssignableFrom(tType) Then
                        Return CType(Activator.CreateInstance(tType), OOCObjectDrawFuncProps)
                    End If
                End If
                Return New OOCObjectDrawFuncProps
            End Function
        End Class
        Public Class OOCObjectDrawFuncProps_PLine
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_PLineDissolved
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_Hatch
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_HatchDissolved
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_HatchSegmented
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_Band
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_BandDissolved
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_BlockRef
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_BlockRefAnno
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectDrawFuncProps_TextAnno
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectExchangeFunc_ImportGeom
            Inherits OOCObjectDrawFuncProps
        End Class
        Public Class OOCObjectExchangeFunc_ImportAnnotation
            Inherits OOCObjectDrawFuncProps
        End Class
#End Region

    End Class
End Namespace
