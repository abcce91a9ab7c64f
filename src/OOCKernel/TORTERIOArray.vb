Namespace OOCKernel

    ''' <summary>
    ''' The kernel's list: vertices, geometry objects, themes, IDs. TempStr carries a text along
    ''' with the list (e.g. the hex handles a dissolved outline was built from).
    ''' </summary>
    Public Class TORTERIOArray
        Inherits ArrayList

        Public Property TempStr As String = ""

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal Items As ICollection)
            MyBase.New(Items)
        End Sub

        'adds a point (or object) and returns its index
        Public Function AddP(ByVal Item As Object) As Integer
            Return MyBase.Add(Item)
        End Function

        'deep copy of a point array (OOCGeomBaseXYZR are copied, other items taken over)
        Public Function ClonePAr() As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            RetArr.TempStr = TempStr
            For Each tItem As Object In Me
                If TypeOf tItem Is OOCGeom.OOCGeomBaseXYZR Then
                    RetArr.Add(DirectCast(tItem, OOCGeom.OOCGeomBaseXYZR).Clone)
                ElseIf TypeOf tItem Is TORTERIOArray Then
                    RetArr.Add(DirectCast(tItem, TORTERIOArray).ClonePAr)
                Else
                    RetArr.Add(tItem)
                End If
            Next
            Return RetArr
        End Function

        Public Function Theme_GetByID(ByVal ThemeID As Integer) As cOOCTheme
            Return Theme_GetByID(Me, ThemeID)
        End Function

        Public Shared Function Theme_GetByID(ByVal Themes As TORTERIOArray, ByVal ThemeID As Integer) As cOOCTheme
            If Themes IsNot Nothing Then
                For Each tTheme As cOOCTheme In Themes
                    If tTheme.ID = ThemeID Then Return tTheme
                Next
            End If
            Return Nothing
        End Function

        Public Function Theme_GetByName(ByVal ThemeName As String) As cOOCTheme
            For Each tTheme As cOOCTheme In Me
                If String.Equals(tTheme.Name, ThemeName, StringComparison.OrdinalIgnoreCase) Then Return tTheme
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' One attribute (name/value). Collections of attributes are keyed with Key = "TORTERIOKey_" &amp; Name.
    ''' </summary>
    Public Class TORTERIOAttribute
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(ByVal Name As String, ByVal Value As Object)
            Me.Name = Name
            Me.Value = Value
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return "TORTERIOKey_" & Name
            End Get
        End Property

        Public Function PairString(Optional ByVal Separator As String = ":") As String
            Return Name & Separator & If(Value Is Nothing, "", Value.ToString)
        End Function

        Friend Function Clone() As TORTERIOAttribute
            Return New TORTERIOAttribute(Name, Value)
        End Function

        Public Overrides Function ToString() As String
            Return PairString(":")
        End Function
    End Class

    ''' <summary>
    ''' Message context of one kernel call (numbered); handed on to the draw/delete handlers.
    ''' </summary>
    Public Class OOCKernelMessage
        Private Shared pLastID As Long
        Public ReadOnly Property ID As Long
        Public Sub New()
            pLastID += 1
            ID = pLastID
        End Sub
    End Class

    ''' <summary>
    ''' A theme of the kernel with its geometry and annotation objects.
    ''' Type: 1 point, 2 line, 3 (and above) polygon (DefThemeTypeVID of the configuration).
    ''' </summary>
    Public Class cOOCTheme
        Public Enum ThemeTypes
            OOCPoint = 1
            OOCLine = 2
            OOCPoly = 3
        End Enum
        Public Enum EnumOOCThemeType
            Annotation = 1
            LineVektor = 2
            Polygon = 3
        End Enum

        Public Property ID As Integer
        Public Property Name As String
        Public Property Description As String = ""
        Public Property Type As Integer
        Public Property IsGisControlled As Boolean = True
        Public ReadOnly Property GeomObjects As New TORTERIOArray
        Public ReadOnly Property AnnotationObjects As New TORTERIOArray
        Friend ParentsDirty As Boolean = False

        Public Sub New(ByVal ID As Integer, ByVal Name As String, ByVal Type As Integer)
            Me.ID = ID
            Me.Name = Name
            Me.Type = Type
        End Sub

        Friend ReadOnly Property IsPoly As Boolean
            Get
                Return Type >= ThemeTypes.OOCPoly
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ID & " " & Name
        End Function
    End Class

    Public Enum enumOOCThemeType
        Point = 1
        Polyline = 2
        Polygon = 3
    End Enum

    'DrawDispRep of the draw handler: what the connection draws for the objects
    Public Enum OOCDrawDetailLevel
        DispRep_Draw = 0
        DispRep_Only_Outline = 1
        DispRep_Draw_and_Outline = 2
    End Enum

End Namespace
