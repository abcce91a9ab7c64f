Imports TORTERIO.OOC.OOCKernel

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Runtime.InteropServices

Module OOCDeclarations

    Public Const CKP As String = "TORTERIOKey_"
    Public Const DSep As String = ";"

    'please note: ApparentIntersections (Geometric Function of ACad) uses a tolleranace of 10E-08 and seems to have problems with less precision
    'it can find two apparent Intersections in one polyline
    Public Const GeomTolerance As Double = 0.0001

    Public Const PolyCorr_MaxPeakLength As Double = 5

    'EED (Extended Entity Data) Application Handles Names
    Public Const EEDAppName_OOCInfo As String = "ISHXOOC_OOCInfo"
    Public Const EEDAppName_GISGeom As String = "ISHXOOC_GISGeom"
    Public Const EEDAppName_GISAnno As String = "ISHXOOC_GISAnno"
    ''' <summary>
    ''' This wildcard matches both the GISGeom and GISAnno application names.
    ''' </summary>
    Public Const EEDAppName_GIS_Filter As String = "ISHXOOC_GIS*"
    Public Const EEDAppName_DispRep As String = "ISHXOOC_DispRep"
    Public Const EEDAppName_DispRepAnno As String = "ISHXOOC_DispRepAnno"
    Public Const EEDAppName_Attributes As String = "ISHXOOC_Attributes"
    Public Const EEDAppName_BaseHandles As String = "ISHXOOC_DispRepBaseHandles"

    Public Const XRecKey_DispRepBaseHandles As String = "ISHXOOC_ParentHandles"

    Public Const EEDAttributeSeperator As String = ":"
    Public Const EEDAttributeOOCObjectIDTag As String = "OOCObjectID"

    'Dictionary Names (Erstellung in PolylineFunctions)
    Public Const DictName_App As String = "ISHXOOC"
    Public Const DictName_DocInfo As String = DictName_App & "_DocInfo"
    'EED = Extended Entities Data = XData in R12

    Public Const OOCDrawObject_DrawEntity As Boolean = False 'default ohne Flüssigkeitsentfernung ist nach dem Boardingmeeting auch false
    Public Const OOCDrawObject_UpdateScreen As Boolean = True
    Public Const OOCSelect_ShowInTree As Boolean = True

    Public Declare Function SetFocus Lib "user32" (ByVal hwnd As IntPtr) As IntPtr

    'Hydraulicsfunctions
    Public OOCAnnotation_BlockName As String = "OOCAnnotation.dwg"
    Public OOCAnnotation_BlockScale As New Scale3d(1, 1, 1)
    Public OOCPoint_BlockName As String = "OOCPoint.dwg"
    Public OOCPoint_BlockScale As New Scale3d(1, 1, 1)

    Public Function OOCConfig_BlockPaths() As String()
        ' Both ";" and "," separate entries, so "A;B,C" yields three paths. An empty setting
        ' yields one empty entry.
        Dim resultPaths As String() = My.Settings.OOCSymbolDirNames.Replace(DSep, ",").Split(CChar(","))
        If resultPaths IsNot Nothing AndAlso resultPaths.GetUpperBound(0) >= 0 Then
            For i As Integer = 0 To resultPaths.GetUpperBound(0)
                ' Each entry's "<TORTERIOAcadAppsPath>" token is replaced with the configured
                ' apps path.
                resultPaths(i) = resultPaths(i).Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
            Next
        End If

        Return resultPaths
    End Function

    Public Function addAttributeToCollection(ByRef AttColl As Collection, ByRef Att As TORTERIOAttribute) As Boolean
        addAttributeToCollection = True
        ' A key holding the "OOCSubObj||||" placeholder is filed under the first free numbered
        ' form, tried from 0 to 100. For example, if "OOCSubObj(000)||||" is taken, index 1
        ' gives "OOCSubObj(001)||||". If all 101 numbered keys are taken, the attribute is not
        ' added and the function still returns True.
        If Att.Key.Contains("OOCSubObj||||") Then
            For i As Integer = 0 To 100
                If Not AttColl.Contains(Att.Key.Replace("OOCSubObj||||", "OOCSubObj(" & Format(i, "000") & ")||||")) Then
                    Call AttColl.Add(Att, Att.Key.Replace("OOCSubObj||||", "OOCSubObj(" & Format(i, "000") & ")||||"))
                    Exit For
                End If
            Next
        Else
            ' Collection.Add raises an error when this key is already in the collection.
            Call AttColl.Add(Att, Att.Key)
        End If
    End Function
    ''' <summary>Theme geometry type of an OOCGeomInfo (OOCThemeGeomType); CAD: plain CAD geometry, no theme type.</summary>
    Public Enum ObjGeomType
        CAD = 0
    End Enum

    ''' <summary>Theme geometry types as numbered in the configuration (DefThemeTypeVID) and the kernel (Theme.Type).</summary>
    Public Enum TableTypes
        Polygon = 3
    End Enum

    ''' <summary>OOCThemeGeomType of point objects.</summary>
    Public Enum OOCGeometryType
        ePointObject = 1
    End Enum

    ''' <summary>Base height of 3D display representations (draw property ThreeDBaseHeightType).</summary>
    Public Enum OOC3DBaseHeightTypes
        oocHighestZ = 0
        oocMidOfHightAndLowestZ = 1
        oocLowestZ = 2
        oocQuasiGeologic = 3
        oocGeologic = 4
    End Enum

    ''' <summary>Status of a theme in the drawing settings (LstItemTheme.Status: 0 ein, 1 gesperrt, 2 aus).</summary>
    Public Enum LstItmStatusTypes
        Active = 0
    End Enum

    Public Class OOCUiAssetConfigData
        Public Class OOCUiAssetConfig
            ''' <summary>Filter mode of the attribute form (F_OOCAttributes.ShowAsFilter): NotVisible = no filter panels.</summary>
            Public Enum EnumOOCUiAssetFilter
                NotVisible = 0
            End Enum
        End Class
    End Class
End Module
