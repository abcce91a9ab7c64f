Option Explicit On 

Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Class OOCDrawFunc

#Region " Constants "
    ''' <summary>
    ''' Private, so only code inside OOCDrawFunc, across all its Partial declarations, sees it.
    ''' </summary>
    Private Const cTestOffsetDist As Double = 0.0001
#End Region

#Region " Variables "
    ' Fallback for geting Annotation when not inside a closed GIS polygon (Pga2001S-11976)
    Friend Shared getAnnoByPolygon_whenNotGisControlled As Boolean = False
#End Region

End Class
