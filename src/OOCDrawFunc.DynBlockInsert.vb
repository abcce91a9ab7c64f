' Inserts a block reference into model space for one kernel geometry object and returns it, opened
' for write in the caller's transaction. The block spec comes from either the alternative array or
' the configured name split on "|||". It holds the block name first and optional parameters after
' it, and names and values may be formulas evaluated against the object's attributes through
' Kernel_FormulaEval. A lone "Sichtbarkeit:=" parameter is served by a static copy of the dynamic
' block; the copy is created once per name and visibility and is reused afterwards. Other
' parameters are written as dynamic properties on the inserted reference, and extra rotation,
' scale and Z-scale from the drawing properties are applied last.
Imports TORTERIO.TORTERIOAcadConn

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Returns Nothing when the block cannot be resolved or inserted; Rotation is in radians.
    ''' BlParams may be the caller's own array, so assignments to BlParams(0) and BlParams(1) below
    ''' change that array too, until ReDim Preserve replaces it with a new one.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_DynBlockInsert(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, ByRef ModelSpace As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord, ByVal Pnt As Autodesk.AutoCAD.Geometry.Point3d, ByVal BlScale As Autodesk.AutoCAD.Geometry.Scale3d, ByVal Rotation As Double, ByVal DispRepScale As Double, Optional ByVal AlternativBlockNameProps As String() = Nothing) As Autodesk.AutoCAD.DatabaseServices.BlockReference
        Dim OutputBlockRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = Nothing
        Dim BlParams As String()
        If AlternativBlockNameProps IsNot Nothing Then
            BlParams = AlternativBlockNameProps
        Else
            ' With no "|||" separator the array has a single element, and only the block name is
            ' used.
            BlParams = Split(OOCDrawFuncPropsA.BlockName, "|||")
        End If
        Dim Rotation1 As Double
        Dim ValDbl As Double
        If BlParams(0).Contains("<<") Then
            ' The name is evaluated only when it contains "<<". Vertizes(0) is cast to the XYZR
            ' vertex type, so this path needs an object whose first vertex is of that type.
            BlParams(0) = KernelConnDoc.Kernel_FormulaEval(BlParams(0), KernelGeomObj.Attributes, CType(KernelGeomObj.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR), DispRepScale, Nothing)
        End If
        Rotation1 = Rotation
        ' The additive rotation is in degrees: an evaluated "90" or "90,0" gives ValDbl = 90 and
        ' adds 90·π/180 = π/2 radians. Val yields 0 for non-numeric text, which leaves the
        ' rotation unchanged.
        If OOCDrawFuncPropsA.BlockRotAdditiveAtt.Trim.Length > 0 Then
            ValDbl = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.BlockRotAdditiveAtt, KernelGeomObj.Attributes, Nothing, 0, Nothing).Replace(",", "."))
            If ValDbl <> 0 Then Rotation1 = Rotation1 + (ValDbl * System.Math.PI) / 180
        End If
        If BlParams.GetUpperBound(0) > 0 Then
            ' The extra fields are rejoined with "|||" so the sub-object marker is found whichever
            ' field holds it.
            Dim AddInfos As String = BlParams(1)
            For CounterIS As Integer = 2 To BlParams.GetUpperBound(0)
                AddInfos = AddInfos & "|||" & BlParams(CounterIS)
            Next
            If AddInfos.ToUpper.Contains("<<OOCSUBOBJ") Then
                ' The attribute name is taken from the 15th character of the rejoined text onward,
                ' with angle brackets and apostrophes removed, and upper-cased for the
                ' case-insensitive match below.
                Dim SIV_PropName As String = Mid(AddInfos, 15).Replace("<", "").Replace(">", "").Replace("'", "").ToUpper
                For Each ObjAtt As OOCKernel.TORTERIOAttribute In KernelGeomObj.Attributes
                    ' When several attributes match, the last one wins. With no match, BlParams(1)
                    ' keeps its original text.
                    If ObjAtt.Name.ToUpper = SIV_PropName Then
                        BlParams(1) = "Sichtbarkeit:='" & ObjAtt.Value.ToString & "'"
                    End If
                Next
                ' Truncates to the name and one parameter, so the visibility test below sees
                ' exactly two entries.
                ReDim Preserve BlParams(1)
            End If
        End If
        ' The prefix test is case-insensitive and requires exactly one parameter; any other
        ' parameter set goes to the dynamic-property branch.
        If BlParams.GetUpperBound(0) = 1 AndAlso
           BlParams(1).ToUpper.StartsWith("SICHTBARKEIT:=") Then

            ' "Sichtbarkeit:=" is 14 characters, so Mid from 15 yields the value part, e.g.
            ' "Sichtbarkeit:='Open'" gives "'Open'" before evaluation.
            Dim DynBlockVisibility As String = KernelConnDoc.Kernel_FormulaEval(Mid(BlParams(1), 15), KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
            ' The copy's name depends on both block name and visibility, so each visibility gets
            ' its own block definition. An existing one is reused without redoing the conversion.
            Dim CopyBlockReplaceName As String = getDynBlockReplaceName(BlParams(0), DynBlockVisibility)
            Dim StaticBlockRefObjID = New Autodesk.AutoCAD.DatabaseServices.ObjectId
            If Not TORTERIOAcTools.BlockExistsInDocument(TrAct, KernelConnDoc.AcadDoc, CopyBlockReplaceName) Then
                Dim AcadBlPath = TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, BlParams(0), OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                ' Ensures layer "0" exists and gets its id for the helper reference.
                Dim LayerId0 = TORTERIOAcTools.createLayer(TrAct, KernelConnDoc.AcadDocDB, "0", 7, -1, 0, "", True, True, 0)
                ' The helper reference is inserted at the origin with unit scale and no rotation,
                ' only to carry the visibility state into the conversion.
                Dim DynBlockRefObjID = TORTERIOAcTools.BlockRefInsert(TrAct, ModelSpace, AcadBlPath, Autodesk.AutoCAD.Geometry.Point3d.Origin, LayerId0, New Autodesk.AutoCAD.Geometry.Scale3d(1, 1, 1), 0, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                If DynBlockRefObjID.IsValid Then
                    ' A separate transaction commits the visibility change before
                    ' BlockDefConvertToStatic receives the reference id; that call is given the
                    ' database, not TrAct.
                    Dim TrBlockConversion = KernelConnDoc.AcadDocDB.TransactionManager.StartTransaction
                    Try
                    Dim DynBlockRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TrBlockConversion.GetObject(DynBlockRefObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    Dim DynBlProperties As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection = DynBlockRef.DynamicBlockReferencePropertyCollection
                    If DynBlProperties IsNot Nothing AndAlso DynBlProperties.Count > 0 Then
                        For Each DynBlProperty As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferenceProperty In DynBlProperties
                            ' Only the first property named "SICHTBARKEIT" in any case is handled.
                            ' A read-only property is not written but is still compared, so a
                            ' mismatch is reported either way.
                            If DynBlProperty.PropertyName.ToUpper = "SICHTBARKEIT" Then
                                If Not DynBlProperty.ReadOnly Then
                                    DynBlProperty.Value = DynBlockVisibility
                                End If
                                If DynBlProperty.Value.ToString <> DynBlockVisibility Then
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung dynamischer zu statischer Block für Block: '" & BlParams(0) & "', Sichtbarkeit: '" & DynBlockVisibility & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    ' Setting TrBlockConversion to Nothing after Dispose keeps Finally from
                    ' disposing it twice. If anything above throws, Finally disposes the
                    ' uncommitted transaction, which discards the change.
                    TrBlockConversion.Commit()
                    TrBlockConversion.Dispose()
                    TrBlockConversion = Nothing
                    Finally
                        If TrBlockConversion IsNot Nothing Then TrBlockConversion.Dispose()
                    End Try
                    ' A failed conversion is only reported, and inserting the copy name below is
                    ' still attempted.
                    If Not TORTERIOAcTools.BlockDefConvertToStatic(KernelConnDoc.AcadDocDB, DynBlockRefObjID, CopyBlockReplaceName, True) Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung dynamischem Block zu statischem Block ('" & CopyBlockReplaceName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            End If
            ' The final reference uses the static copy at the target point, scale and combined
            ' rotation. It passes an empty ObjectId in the layer position, whereas the helper got
            ' layer "0".
            Dim BlockRefObjID = TORTERIOAcTools.BlockRefInsert(TrAct, ModelSpace, CopyBlockReplaceName, Pnt, New Autodesk.AutoCAD.DatabaseServices.ObjectId, BlScale, Rotation1, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            If BlockRefObjID.IsValid Then OutputBlockRef = TrAct.GetObject(BlockRefObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

        Else
            ' Here the search across all directories is always on, whereas the visibility branch
            ' uses the document's BlInsert_SearchAllDirectories setting. An empty result means the
            ' block was not found.
            Dim FullBlName As String = TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, BlParams(0), OOCConfig_BlockPaths, True)
            If FullBlName.Length > 0 Then
                Dim BlockRefObjID = TORTERIOAcTools.BlockRefInsert(TrAct, ModelSpace, FullBlName, Pnt, New Autodesk.AutoCAD.DatabaseServices.ObjectId, BlScale, Rotation1, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                If BlockRefObjID.IsValid Then OutputBlockRef = TrAct.GetObject(BlockRefObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                Try
                    ' Parameters are applied only when the inserted block is dynamic.
                    If OutputBlockRef IsNot Nothing AndAlso OutputBlockRef.IsDynamicBlock AndAlso BlParams.GetUpperBound(0) > 0 Then
                        For CounterIS As Integer = 1 To BlParams.GetUpperBound(0)
                            ' Each parameter is "name:value", and only the text between the first
                            ' and second colon is used as the value. Entries without a colon are
                            ' skipped.
                            Dim BlParam() As String = BlParams(CounterIS).Split(":"c)
                            If BlParam.GetUpperBound(0) > 0 Then
                                Dim BlParamName As String = BlParam(0)
                                Dim BlParamValue As String = BlParam(1)
                                ' The formula-evaluated value replaces the raw text assigned
                                ' above.
                                BlParamValue = KernelConnDoc.Kernel_FormulaEval(BlParam(1), KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                                Dim DynBlProperties As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection = OutputBlockRef.DynamicBlockReferencePropertyCollection
                                If DynBlProperties IsNot Nothing AndAlso DynBlProperties.Count > 0 Then
                                    For Each DynBlProperty As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferenceProperty In DynBlProperties
                                        If DynBlProperty.PropertyName.ToUpper = BlParamName.ToUpper Then
                                            If Not DynBlProperty.ReadOnly Then
                                                ' The property's current value type decides the
                                                ' conversion. Doubles accept a decimal comma, so
                                                ' "2,5" becomes 2.5; integer types go through Val,
                                                ' then CInt; anything else receives the string.
                                                Select Case DynBlProperty.Value.GetType.ToString
                                                    Case "System.Double"
                                                        DynBlProperty.Value = Val(BlParamValue.Replace(",", "."))
                                                    Case "System.Integer", "System.Int16", "System.Int32"
                                                        DynBlProperty.Value = CInt(Val(BlParamValue))
                                                    Case Else
                                                        DynBlProperty.Value = BlParamValue
                                                End Select
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' Any exception while setting parameters is reported and swallowed, and the
                    ' reference already inserted is still returned.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Auswertung dynamischer Blöcke", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockinsertion failed ('" & BlParams(0) & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If
        ' The steps below run after either branch and modify the returned reference in place.
        If OutputBlockRef IsNot Nothing Then
            If OOCDrawFuncPropsA.BlockScaleAddFormula.Trim.Length > 0 Then
                Dim BlockScaleFormula As String = OOCDrawFuncPropsA.BlockScaleAddFormula.Trim
                ' A leading label up to the first colon is dropped. IndexOf is zero-based and Mid
                ' one-based, so +2 starts just after the colon: "S: 2*x" gives IndexOf 1, then Mid
                ' from 3, then "2*x" after Trim.
                If BlockScaleFormula.IndexOf(":"c) >= 0 Then BlockScaleFormula = Mid(BlockScaleFormula, BlockScaleFormula.IndexOf(":"c) + 2).Trim
                Dim BlockScaleFormulaValue As String = KernelConnDoc.Kernel_FormulaEval(BlockScaleFormula, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Trim
                If BlockScaleFormulaValue.Length > 0 Then
                    Dim BlockScaleFor As Double = Val(BlockScaleFormulaValue.Replace(",", "."))
                    ' Zero, negative or non-numeric results leave the scale unchanged. Otherwise
                    ' the factor multiplies the current X scale, e.g. X = 0.5 with factor 4 gives
                    ' 2.
                    If BlockScaleFor > 0 Then
                        ' Type 0 delegates to BlockRefScale. Types 1 to 3 set a uniform scale from
                        ' X directly and differ only in how attributes are handled, and any other
                        ' value does nothing.
                        Select Case OOCDrawFuncPropsA.BlockScaleAddAttScaleType
                            Case 0
                                Dim NewScale As Double = OutputBlockRef.ScaleFactors.X * BlockScaleFor
                                TORTERIOAcTools.BlockRefScale(TrAct, OutputBlockRef, NewScale)
                            Case 1
                                Dim NewScale As Double = OutputBlockRef.ScaleFactors.X * BlockScaleFor
                                OutputBlockRef.ScaleFactors = New Autodesk.AutoCAD.Geometry.Scale3d(NewScale, NewScale, NewScale)
                                ' Each attribute's offset from the insertion point is multiplied
                                ' by the factor, so attributes move with the scaled geometry while
                                ' their text height stays. An offset of (1,0,0) with factor 2 puts
                                ' the attribute at insertion point + (2,0,0).
                                If OutputBlockRef.AttributeCollection IsNot Nothing AndAlso OutputBlockRef.AttributeCollection.Count > 0 Then
                                    For Each BlAttRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In OutputBlockRef.AttributeCollection
                                        Dim BlAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TrAct.GetObject(BlAttRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                        Dim BlAttRefPos As Autodesk.AutoCAD.Geometry.Point3d = TORTERIOAcTools.getTextPositionPoint(BlAttRef)
                                        Dim OffsetVector As Autodesk.AutoCAD.Geometry.Vector3d = TORTERIOAcTools.TORTERIOGetVectorTo(OutputBlockRef.Position, BlAttRefPos)
                                        OffsetVector = OffsetVector.MultiplyBy(BlockScaleFor)
                                        TORTERIOAcTools.setPositionPoint(BlAttRef, OutputBlockRef.Position + OffsetVector)
                                    Next
                                End If
                            Case 2
                                Dim NewScale As Double = OutputBlockRef.ScaleFactors.X * BlockScaleFor
                                OutputBlockRef.ScaleFactors = New Autodesk.AutoCAD.Geometry.Scale3d(NewScale, NewScale, NewScale)
                                If OutputBlockRef.AttributeCollection IsNot Nothing AndAlso OutputBlockRef.AttributeCollection.Count > 0 Then
                                    For Each BlAttRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In OutputBlockRef.AttributeCollection
                                        Dim BlAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TrAct.GetObject(BlAttRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                        ' Attribute positions stay as they are, and only the text
                                        ' height is multiplied by the factor.
                                        BlAttRef.Height = BlAttRef.Height * BlockScaleFor
                                    Next
                                End If
                            Case 3
                                Dim NewScale As Double = OutputBlockRef.ScaleFactors.X * BlockScaleFor
                                ' Only the reference scale changes; attribute references are not
                                ' touched.
                                OutputBlockRef.ScaleFactors = New Autodesk.AutoCAD.Geometry.Scale3d(NewScale, NewScale, NewScale)
                        End Select
                    End If
                End If
            End If
            ' This runs after the uniform scaling and replaces only Z, keeping X and Y, so (2,2,2)
            ' with a Z value of 5 becomes (2,2,5). The same label stripping and positive-value
            ' rule apply.
            If OOCDrawFuncPropsA.ThreeDBlockZScaleStr.Trim.Length > 0 Then
                Dim Z_scale_Str As String = OOCDrawFuncPropsA.ThreeDBlockZScaleStr.Trim
                If Z_scale_Str.IndexOf(":"c) >= 0 Then Z_scale_Str = Mid(Z_scale_Str, Z_scale_Str.IndexOf(":"c) + 2).Trim
                Dim BlockScaleFormulaValue As String = KernelConnDoc.Kernel_FormulaEval(Z_scale_Str, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Trim
                If BlockScaleFormulaValue.Length > 0 Then
                    Dim Z_scale As Double = Val(BlockScaleFormulaValue.Replace(",", "."))
                    If Z_scale > 0 Then OutputBlockRef.ScaleFactors = New Autodesk.AutoCAD.Geometry.Scale3d(OutputBlockRef.ScaleFactors.X, OutputBlockRef.ScaleFactors.Y, Z_scale)
                End If
            End If
        End If
        Return OutputBlockRef
    End Function

End Class
