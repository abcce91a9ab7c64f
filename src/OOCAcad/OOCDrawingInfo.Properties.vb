Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor

Namespace OOCAcad
Partial Public Class OOCDrawingInfo
    Inherits TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc

    ''' <summary>
    ''' Kept as passed to the constructor and assigned before any property is added.
    ''' </summary>
    Private pKernelConnDoc As OOCKernelConnDoc
    Private pLstItemsDispRepColl As Microsoft.VisualBasic.Collection
    Private pLstItemsThemesColl As Microsoft.VisualBasic.Collection
    Private pMainTreeNodes() As TreeNode
    Private pIsInitialized_Themes As Boolean = False
    Private pIsInitialized_DispReps As Boolean = False
    Private pIsInitialized_MainTree As Boolean = False
    Private pIsInitialized_DwgProp As Boolean = False

    ''' <summary>
    ''' Drawing properties (shown in PG_DrawingProperties) with their defaults, then read from the
    ''' drawing's ISHXOOC_DocInfo record, which is created from these values if it is missing.
    ''' </summary>
    Public Sub New(ByRef KernelConnDoc As OOCKernelConnDoc)
        ' Stored first, before the properties are added and before getProperties_FromDwg runs at
        ' the end of the constructor.
        pKernelConnDoc = KernelConnDoc
        ' The Name strings serve as keys: OOCAnnotation_Create indexes pDrawingInfo with
        ' "DocRotateReq", so a renamed Name would no longer match such lookups. The Description
        ' texts only state ranges and are not checked here.
        AddProperty(Name:="DocName", DisplayName:="DocName", PropertyType:=GetType(String), Description:="Name der Zeichnung", Value:="", Category:="Zeichnung")
        AddProperty(Name:="DocVersionMjr", DisplayName:="DocVersionMjr", PropertyType:=GetType(Integer), Description:="Version (Hauptnummer)", Value:=1, Category:="Zeichnung")
        AddProperty(Name:="DocVersionMnr", DisplayName:="DocVersionMnr", PropertyType:=GetType(Integer), Description:="Version (Unternummer)", Value:=0, Category:="Zeichnung")
        AddProperty(Name:="DocDescription", DisplayName:="DocDescription", PropertyType:=GetType(String), Description:="Beschreibung der Zeichnung", Value:="", Category:="Zeichnung")
        ' The tolerance default comes from OOCDeclarations.GeomTolerance rather than a literal, so
        ' it follows that shared value.
        AddProperty(Name:="DocTolerance", DisplayName:="DocTolerance", PropertyType:=GetType(Double), Description:="Geometrietoleranz (> 0)", Value:=OOCDeclarations.GeomTolerance, Category:="Geometrie")
        AddProperty(Name:="DocSegment_MaxBulgeDist", DisplayName:="DocSegment_MaxBulgeDist", PropertyType:=GetType(Double), Description:="max. Stichhöhe bei Bogensegmentierung (> 0)", Value:=0.001, Category:="Geometrie")
        ' Declared as Double although it counts segments, so the default is written as 16.0 to
        ' match the type.
        AddProperty(Name:="DocSegment_MinCircleSegments", DisplayName:="DocSegment_MinCircleSegments", PropertyType:=GetType(Double), Description:="min. Anzahl Segmente eines Kreises (>= 4)", Value:=16.0, Category:="Geometrie")
        ' The range given in the description (> 0 and <= 1) is not enforced when the default of
        ' 0.7 is set.
        AddProperty(Name:="DocSegmentedAngleSpeed", DisplayName:="DocSegmentedAngleSpeed", PropertyType:=GetType(Double), Description:="Winkelgeschwindigkeit segmentierter Polygone (> 0 und <= 1)", Value:=0.7, Category:="Geometrie")
        ' When True, OOCAnnotation_Create asks for a rotation for every theme, not only for theme
        ' type 2; when False, other themes get angle 0.
        AddProperty(Name:="DocRotateReq", DisplayName:="DocRotateReq", PropertyType:=GetType(Boolean), Description:="Drehung bei Punktobjekten abfragen", Value:=False, Category:="Darstellung")
        AddProperty(Name:="DocDispRepForPlot", DisplayName:="DocDispRepForPlot", PropertyType:=GetType(Boolean), Description:="Darstellung für Plot", Value:=True, Category:="Darstellung")
        AddProperty(Name:="OOCUpdateComlexDispReps", DisplayName:="OOCUpdateComlexDispReps", PropertyType:=GetType(Boolean), Description:="komplexe Darstellungen aktualisieren", Value:=True, Category:="Darstellung")
        AddProperty(Name:="OOCUpdate3DDispReps", DisplayName:="OOCUpdate3DDispReps", PropertyType:=GetType(Boolean), Description:="3D-Darstellungen aktualisieren", Value:=False, Category:="Darstellung")
        AddProperty(Name:="OOCCalcNeighbourDependingDispReps", DisplayName:="OOCCalcNeighbourDependingDispReps", PropertyType:=GetType(Boolean), Description:="nachbarabhängige Darstellungen berechnen", Value:=True, Category:="Darstellung")
        AddProperty(Name:="OOCScalesToShow_DispRepShowAll", DisplayName:="OOCScalesToShow_DispRepShowAll", PropertyType:=GetType(Boolean), Description:="alle Maßstäbe anzeigen (Maßstabsfilter aus)", Value:=False, Category:="Darstellung")
        AddProperty(Name:="OOCDgmName", DisplayName:="OOCDgmName", PropertyType:=GetType(String), Description:="Name des Geländemodells", Value:="", Category:="Gelände")
        ' Added last, so every property exists with its default before the drawing values are read
        ' below.
        AddProperty(Name:="OOCKernelActive", DisplayName:="OOCKernelActive", PropertyType:=GetType(Boolean), Description:="OOC-Kern aktiv", Value:=True, Category:="Kernel")
        ' Called only after all properties are added, so values from the drawing replace the
        ' defaults. Per the summary, a missing ISHXOOC_DocInfo record is created from the defaults
        ' set above.
        getProperties_FromDwg()
    End Sub

End Class
End Namespace
