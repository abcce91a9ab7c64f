Namespace My.Resources

    ''' <summary>The pictures the designers name, from Resources.resx (blank placeholders: the originals are not in the project).</summary>
    Friend Class Resources
        ''' <summary>
        ''' Looks resources up under the base name "TORTERIO.OOC.Resources" in the assembly that
        ''' contains this class; it must be declared before the properties, because shared
        ''' initializers run in declaration order and Img would otherwise find it still Nothing.
        ''' </summary>
        Private Shared ReadOnly pManager As New Global.System.Resources.ResourceManager("TORTERIO.OOC.Resources", GetType(Resources).Assembly)
        Private Shared Function Img(Name As String) As System.Drawing.Bitmap
            ' GetObject uses the current UI culture; a name that is not found gives Nothing, which
            ' CType passes through as a Nothing bitmap, while an entry that is not a Bitmap raises
            ' InvalidCastException here.
            Return CType(pManager.GetObject(Name), System.Drawing.Bitmap)
        End Function
        ''' <summary>
        ''' Each property is filled once, when the class is first used, and all properties are
        ''' loaded together at that point; every caller then receives the same Bitmap instance, so
        ''' disposing it affects all other users.
        ''' </summary>
        Friend Shared ReadOnly Property Arrow_Down_16x16 As System.Drawing.Bitmap = Img("Arrow_Down_16x16")
        Friend Shared ReadOnly Property Arrow_Up_16x16 As System.Drawing.Bitmap = Img("Arrow_Up_16x16")
        Friend Shared ReadOnly Property Delete_RowSingle_16x16 As System.Drawing.Bitmap = Img("Delete_RowSingle_16x16")
        Friend Shared ReadOnly Property DispRep_Delete01_16x16 As System.Drawing.Bitmap = Img("DispRep_Delete01_16x16")
        Friend Shared ReadOnly Property DispRep_Regen01_16x16 As System.Drawing.Bitmap = Img("DispRep_Regen01_16x16")
        Friend Shared ReadOnly Property Exchange_DwgSave_16x16 As System.Drawing.Bitmap = Img("Exchange_DwgSave_16x16")
        Friend Shared ReadOnly Property Exchange_ShapeLoad_16x16 As System.Drawing.Bitmap = Img("Exchange_ShapeLoad_16x16")
        Friend Shared ReadOnly Property Exchange_ShapeSave_16x16 As System.Drawing.Bitmap = Img("Exchange_ShapeSave_16x16")
        Friend Shared ReadOnly Property GIS_Annotate01_16x16 As System.Drawing.Bitmap = Img("GIS_Annotate01_16x16")
        Friend Shared ReadOnly Property GIS_FindIsland_16x16 As System.Drawing.Bitmap = Img("GIS_FindIsland_16x16")
        Friend Shared ReadOnly Property GIS_Island02_16x16 As System.Drawing.Bitmap = Img("GIS_Island02_16x16")
        Friend Shared ReadOnly Property GIS_Island03_16x16 As System.Drawing.Bitmap = Img("GIS_Island03_16x16")
        Friend Shared ReadOnly Property GeomBufferCreate03_16x16 As System.Drawing.Bitmap = Img("GeomBufferCreate03_16x16")
        Friend Shared ReadOnly Property GeomCenterLine02_16x16 As System.Drawing.Bitmap = Img("GeomCenterLine02_16x16")
        Friend Shared ReadOnly Property GeomClean03_16x16 As System.Drawing.Bitmap = Img("GeomClean03_16x16")
        Friend Shared ReadOnly Property GeomEdit_PLineBreak01_16x16 As System.Drawing.Bitmap = Img("GeomEdit_PLineBreak01_16x16")
        Friend Shared ReadOnly Property GeomEdit_PLineVertexAdd01_16x16 As System.Drawing.Bitmap = Img("GeomEdit_PLineVertexAdd01_16x16")
        Friend Shared ReadOnly Property GeomEdit_PLineVertexReorder01_16x16 As System.Drawing.Bitmap = Img("GeomEdit_PLineVertexReorder01_16x16")
        Friend Shared ReadOnly Property GeomFollowLine02_16x16 As System.Drawing.Bitmap = Img("GeomFollowLine02_16x16")
        Friend Shared ReadOnly Property GeomGPoly01_16x16 As System.Drawing.Bitmap = Img("GeomGPoly01_16x16")
        Friend Shared ReadOnly Property GeomInfoAtPoint01_16x16 As System.Drawing.Bitmap = Img("GeomInfoAtPoint01_16x16")
        Friend Shared ReadOnly Property GeomSelAtPoint01_16x16 As System.Drawing.Bitmap = Img("GeomSelAtPoint01_16x16")
        ''' <summary>
        ''' The lookup key is the quoted string, not the property name, so renaming a property
        ''' leaves its resource unchanged; this entry and TORTERIO_MsgErrShow use keys without a
        ''' size suffix.
        ''' </summary>
        Friend Shared ReadOnly Property Geom_CAD2KernelRepair As System.Drawing.Bitmap = Img("Geom_CAD2KernelRepair")
        Friend Shared ReadOnly Property Geom_DispRep_DrawOrder_16x16 As System.Drawing.Bitmap = Img("Geom_DispRep_DrawOrder_16x16")
        Friend Shared ReadOnly Property OOCAreaReport02_16x16 As System.Drawing.Bitmap = Img("OOCAreaReport02_16x16")
        Friend Shared ReadOnly Property OOCGeom_Dissolve_16x16 As System.Drawing.Bitmap = Img("OOCGeom_Dissolve_16x16")
        Friend Shared ReadOnly Property OOCGeom_Grip_16x16 As System.Drawing.Bitmap = Img("OOCGeom_Grip_16x16")
        Friend Shared ReadOnly Property OOCGeom_Highlight02_16x16 As System.Drawing.Bitmap = Img("OOCGeom_Highlight02_16x16")
        Friend Shared ReadOnly Property OOCLayerTemp_ObjectsErase_16x16 As System.Drawing.Bitmap = Img("OOCLayerTemp_ObjectsErase_16x16")
        Friend Shared ReadOnly Property OOCLayerTemp_ObjectsHighlight_16x16 As System.Drawing.Bitmap = Img("OOCLayerTemp_ObjectsHighlight_16x16")
        Friend Shared ReadOnly Property OOCLayerTemp_ObjectsTo_16x16 As System.Drawing.Bitmap = Img("OOCLayerTemp_ObjectsTo_16x16")
        Friend Shared ReadOnly Property OOCLayerTemp_Set_16x16 As System.Drawing.Bitmap = Img("OOCLayerTemp_Set_16x16")
        Friend Shared ReadOnly Property OOCPlot02_16x16 As System.Drawing.Bitmap = Img("OOCPlot02_16x16")
        Friend Shared ReadOnly Property Search_16x16 As System.Drawing.Bitmap = Img("Search_16x16")
        Friend Shared ReadOnly Property TORTERIO_MsgErrShow As System.Drawing.Bitmap = Img("TORTERIO_MsgErrShow")
    End Class

End Namespace
