' Stand-in for the maker's GIS library: TORTERIO.TORTERIOGisDisplay, TORTERIO.TORTERIOGisConn and TORTERIO.TORTERIOGisGlobals (display settings for drawing GIS geometries). Not the real product.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace TORTERIO.TORTERIOGisDisplay

    ''' <summary>How one part of a GIS geometry is drawn (see GisGeomBase.drawGeom).</summary>
    Public Class GisDisplayPropertyItem
        Public Property LayerName As String
        Public Property FillLayerName As String
        Public Property FillHatchUse As Boolean
        Public Property FillMPolygonUse As Boolean
        Public Property FillOutlineUse As Boolean
        Public Property FillIslandlineUse As Boolean
        Public Property PointUse As Boolean
    End Class

    Public Class GisDisplayProperties
        Public Property DisplayPropertyItems As New List(Of GisDisplayPropertyItem)
    End Class

End Namespace

Namespace TORTERIO

    Public NotInheritable Class TORTERIOGisConn

        ''' <summary>
        ''' Display settings for drawing any GIS geometry: one item on the current layer of the
        ''' active drawing that draws points, lines and polygon outlines and islands, no fill.
        ''' </summary>
        Public Shared Function getGenericDispProps() As TORTERIOGisDisplay.GisDisplayProperties
            Dim layer As String = ""
            Dim doc = ActiveDocument()
            If doc IsNot Nothing Then
                Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                    layer = CType(tr.GetObject(doc.Database.Clayer, OpenMode.ForRead), LayerTableRecord).Name
                    tr.Commit()
                End Using
            End If
            Dim props As New TORTERIOGisDisplay.GisDisplayProperties
            props.DisplayPropertyItems.Add(New TORTERIOGisDisplay.GisDisplayPropertyItem With {
                .LayerName = layer, .FillLayerName = layer, .PointUse = True, .FillOutlineUse = True, .FillIslandlineUse = True,
                .FillHatchUse = False, .FillMPolygonUse = False})
            Return props
        End Function

    End Class

    Public NotInheritable Class TORTERIOGisGlobals

        ''' <summary>
        ''' Distance under which two GIS coordinates count as the same point: one unit of the last
        ''' decimal place the drawing shows for lengths (system variable LUPREC), e.g. 0.0001 for 4.
        ''' </summary>
        Public Shared ReadOnly Property Tolerance As Double
            Get
                Return Math.Pow(10.0, -Convert.ToInt32(Autodesk.AutoCAD.ApplicationServices.Application.GetSystemVariable("LUPREC")))
            End Get
        End Property

    End Class

End Namespace
