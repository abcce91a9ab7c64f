Namespace OOCKernel.OOCGeom

    Public Enum GeomType
        gtNode = 0
        gtPoint = 1
        gtLine = 2
        gtPolygon = 3
    End Enum

    Public Enum enumOOCThemeTypes
        eObjectClass = 0
        ePoint = 1
        ePolyline = 2
        ePolygon = 3
        eObjectInfo = 4
    End Enum

    ''' <summary>
    ''' One vertex: coordinates, bulge of the segment starting here, rotation (points/annotations).
    ''' TempStr carries a text, e.g. the ExternalID of the neighbour along the segment starting here.
    ''' </summary>
    Public Class OOCGeomBaseXYZR
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Buldge As Double
        Public Property Rotation As Double
        Public Property TempStr As String = ""

        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, Optional ByVal Rotation As Double = 0, Optional ByVal Buldge As Double = 0)
            Me.X = X : Me.Y = Y : Me.Z = Z
            Me.Rotation = Rotation
            Me.Buldge = Buldge
        End Sub

        Friend Function Clone() As OOCGeomBaseXYZR
            Return New OOCGeomBaseXYZR(X, Y, Z, Rotation, Buldge) With {.TempStr = TempStr}
        End Function

        Friend Function DistanceTo(ByVal Other As OOCGeomBaseXYZR) As Double
            Return Math.Sqrt((X - Other.X) ^ 2 + (Y - Other.Y) ^ 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", X, Y, Z)
        End Function
    End Class

    ''' <summary>
    ''' A geometry object of the kernel: vertices, attributes (Collection keyed TORTERIOKey_Name),
    ''' child polygons (islands lying inside), label (annotation) objects, ExternalID (CAD handle, negative while new).
    ''' </summary>
    Public Class OOCGeomBase
        Public Property Vertizes As TORTERIOArray
        Public Property Attributes As Collection
        Public Property ChildObjects As New TORTERIOArray
        Public Property LabelObjects As New TORTERIOArray
        Public Property ExternalID As Long
        Public Property Theme As cOOCTheme
        Public Property IsNew As Boolean
        Public Property IsChanged As Boolean
        Public Property TempStr As String = ""
        Friend ParentObject As OOCGeomBase

        Public Sub New()
            Vertizes = New TORTERIOArray
            Attributes = New Collection
        End Sub

        'area of the outline minus the areas of the child polygons (islands)
        Public ReadOnly Property AreaNetto As Double
            Get
                Dim RetVal As Double = KernelGeom.Area(Vertizes, Theme)
                For Each tChild As OOCGeomBase In ChildObjects
                    RetVal -= KernelGeom.Area(tChild.Vertizes, Theme)
                Next
                Return RetVal
            End Get
        End Property

        'length of the (bulge-segmented) outline in XY
        Public ReadOnly Property Length2D As Double
            Get
                Return KernelGeom.Length2D(Vertizes, Theme)
            End Get
        End Property

        Friend Function AttributeValue(ByVal Name As String) As String
            If Attributes IsNot Nothing AndAlso Attributes.Contains("TORTERIOKey_" & Name) Then
                Dim tAtt As TORTERIOAttribute = Attributes("TORTERIOKey_" & Name)
                If tAtt.Value IsNot Nothing Then Return tAtt.Value.ToString
            End If
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Me.GetType.Name & " " & Hex(ExternalID) & " (" & Vertizes.Count & " Vertizes)"
        End Function
    End Class

    Public Class OOCGeomNode
        Inherits OOCGeomBase
        Public Property OffsetX As Double
        Public Property OffsetY As Double
    End Class

    Public Class OOCGeomArc
        Inherits OOCGeomBase
    End Class

    Public Class OOCGeomPoly
        Inherits OOCGeomBase
    End Class

    ''' <summary>
    ''' Annotation (label) of a geometry object: one vertex (position, rotation), offsets, scale.
    ''' </summary>
    Public Class OOCGeomAnnotation
        Inherits OOCGeomBase
        Public Property OffsetX As Double
        Public Property OffsetY As Double
        Public Property OffsetZ As Double
        Public Property ScaleFactor As Double = -1
        Public Property DisplayScaleFilter As String = "notDefined"
        'the labelled geometry object
        Friend GeomObject As OOCGeomBase
    End Class

End Namespace
