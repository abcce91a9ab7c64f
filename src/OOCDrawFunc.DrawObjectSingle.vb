Imports TORTERIO.OOC.OOCAcad.OOCGeomInfo

Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCAcad

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Builds the drawing entities of one kernel geometry for every draw function of its configured
    ''' object and returns their OOCGeomInfo items in draw-function order. When
    ''' NeighbourDependingOnly is True, only draw functions marked neighbour-depending run;
    ''' otherwise every non-erased one does. The returned collection is never Nothing and is empty
    ''' when nothing was drawn.
    ''' </summary>
    Friend Shared Function OOCDrawObjectSingle(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                        ByRef TrAct As Transaction,
                                                        ByRef MsgID As OOCKernel.OOCKernelMessage,
                                                        ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                                        ByVal NeighbourDependingOnly As Boolean) As Collection

        ' This is created before any check so that every early return still hands the caller an
        ' empty collection.
        Dim colOOCGeomInfo As New Collection

        ' Under On Error Resume Next a failing statement is skipped and execution continues with
        ' the next one. A failed step leaves its variable at Nothing or its earlier value instead
        ' of aborting, so the later Nothing checks are what stop the work.
        On Error Resume Next

        ' bOOCDrawFunc records only whether the representation appears in pDispRepCreateFilter. It
        ' is declared once, outside the loop, and set back to False for each draw function before
        ' the filter scan. A match found for one draw function therefore never carries into the
        ' next one.
        Dim bOOCDrawFunc As Boolean

        ' Only the kernel geometry is tested here, because everything after this reads its
        ' Attributes, ExternalID and Theme. The form "Is Nothing = True" compares the Boolean
        ' result of the Is test, so it behaves like a plain Is Nothing.
        If KernelGeomObj Is Nothing = True Then

            ' MessageAdd2 is called with one, two or three arguments in this routine. Here the
            ' second argument is vbNullString, whereas the unknown-object message passes Err.
            MessageAdd2("ModelSpace or OOCObject not defined to create Representation", vbNullString)

            ' Leaving here skips the draw-function loop entirely. No inner collection is created
            ' in pGeomDrawDoneHandles, and the caller gets the collection created at the top with
            ' Count 0.
            Return colOOCGeomInfo

        End If

        ' The attribute keyed "TORTERIOKey_OOCObjectID" is cast to TORTERIOAttribute and its Value
        ' turned into text so it can key OOCObjectColl. If the attribute is missing or the cast
        ' fails, the statement is skipped and sOOCObjectID stays Nothing, so the lookup that
        ' follows has no usable key.
        Dim sOOCObjectID As String = CType(KernelGeomObj.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString
        ' A failed lookup is skipped under On Error Resume Next and leaves curOOCObject at
        ' Nothing. The unknown-object check catches that case. The geometry info read next is
        ' found through the document database and the geometry's ExternalID handle, before that
        ' check runs.
        Dim curOOCObject As OOCObject = KernelConnDoc.pOOCConfigData.OOCObjectColl(sOOCObjectID)

        ' nur eine Geometrie einfuegen
        Dim curGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcTools.getObjectIDByHandle(KernelConnDoc.AcadDocDB, KernelGeomObj.ExternalID), TrAct)

        ' An unknown object ends the call before any draw function runs. For a geometry whose
        ' object ID is not in OOCObjectColl, only the message is produced and nothing is drawn.
        If curOOCObject Is Nothing = True Then

            ' Err carries the error of the last failed statement, if any, into the message.
            MessageAdd2("Unknown OOCObjectID", Err)

            ' As with a missing geometry, the done-handles store is left unchanged and the empty
            ' result goes back to the caller.
            Return colOOCGeomInfo

        End If

        ' The test and the loop both call OOCDrawFuncColl with False. When this test finds
        ' Nothing, the Else branch at the end of the routine reports that the object has no
        ' drawing functions.
        If curOOCObject.OOCDrawFuncColl(False) Is Nothing = False Then

            ' cycle through all OOCDisprepDrawFunc
            Dim curDrawFunc As OOCObjectDrawFunc

            ' Draw functions run in the collection's order, and each one's items are appended to
            ' colOOCGeomInfo before the next one starts. One geometry can therefore yield several
            ' groups of entries, one group per draw function that passes every gate.
            For Each curDrawFunc In curOOCObject.OOCDrawFuncColl(False)

                ' Erased draw functions are skipped entirely, including the filter checks below.
                If curDrawFunc.IsErased = False Then

                    ' In the neighbour-only pass, draw functions that do not depend on neighbours
                    ' are left untouched.
                    If curDrawFunc.isNeighbourDepending _
                    OrElse NeighbourDependingOnly = False Then
                        ' Darstellung dieses OOCObjects bei dieser Layoutkomponente?

                        bOOCDrawFunc = False

                        ' An empty filter array has upper bound -1, so the loop is skipped and
                        ' only the Active value decides at 93.
                        If KernelConnDoc.pDispRepCreateFilter.GetUpperBound(0) >= 0 Then
                            ' The filter is a zero-based array of representation IDs, and each
                            ' entry is compared with this draw function's representation ID.
                            ' Example: with filter {3, 7}, representation 7 matches on the second
                            ' pass. Representation 5 matches neither entry and leaves bOOCDrawFunc
                            ' False.
                            For i As Integer = 0 To KernelConnDoc.pDispRepCreateFilter.GetUpperBound(0)

                                ' A match forces this display representation to be drawn even when
                                ' it is not active.
                                If KernelConnDoc.pDispRepCreateFilter(i) = curDrawFunc.OOCDispRep.ID Then

                                    ' The flag only lets the draw function past the Active test.
                                    ' The representation must still be found by getDispRepInfo,
                                    ' and the formula filter and the done-handles check still
                                    ' apply.
                                    bOOCDrawFunc = True

                                    ' One match is enough to set the flag, so the scan stops at
                                    ' the first one. Duplicate IDs in the filter make no
                                    ' difference.
                                    Exit For

                                End If

                            Next

                        End If

                        ' This item supplies ID, Active and DrawScale for the rest of the
                        ' iteration. Active takes part in the draw decision, DrawScale goes to the
                        ' filter formula and to several drawing routines, and ID selects the
                        ' matching draw functions of sub-objects.
                        Dim OOCDispRepInfo As LstItemDispRep
                        ' The lookup is by the ID as a string. An unknown representation yields
                        ' Nothing, and the draw function is skipped at 93.
                        OOCDispRepInfo = KernelConnDoc.OOCDrawingInfo.getDispRepInfo(curDrawFunc.OOCDispRep.ID.ToString)


                        ' Draw when the representation is listed in the create filter or its
                        ' Active value is 1. Any other Active value without a filter match skips
                        ' it.
                        If Not OOCDispRepInfo Is Nothing _
                        AndAlso (bOOCDrawFunc = True OrElse OOCDispRepInfo.Active = 1) Then

                            ' With no filter formula, or an empty one, the draw function always
                            ' runs.
                            Dim bFilterDrawFunc As Boolean = True

                            ' The two nested tests mean the formula is evaluated only when
                            ' DrawFilterEval is set and has at least one character. Every other
                            ' draw function keeps the True default and goes straight to the
                            ' done-handles check.
                            If Not curDrawFunc.OOCDrawFuncPropsA.DrawFilterEval Is Nothing Then

                                If curDrawFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0 Then

                                    ' AttrsEvalFilter holds the formula result as text, and only
                                    ' its beginning is tested. Any text after a leading TRUE or
                                    ' ERROR is ignored, so "TRUE;x" still draws.
                                    Dim AttrsEvalFilter As String
                                    ' The geometry argument of Kernel_FormulaEval is typed
                                    ' OOCGeomBaseXYZR. Only a single kernel point is ever handed
                                    ' over, never the whole geometry.
                                    Dim kernelGeomBase As OOCKernel.OOCGeom.OOCGeomBaseXYZR

                                    ' A Dim without an initializer inside a loop keeps its value
                                    ' from the previous pass in VB.NET. Without this reset, a
                                    ' point found for an earlier draw function could reach the
                                    ' formula of a later one.
                                    kernelGeomBase = Nothing
                                    ' The single point is passed to the formula only for theme
                                    ' type VID 1 with exactly one kernel point. Otherwise the
                                    ' formula gets Nothing for the geometry.
                                    If curOOCObject.OOCTheme.DefThemeTypeVID = 1 Then
                                        ' The theme-type test comes first, so KernelPointColl is
                                        ' read only for theme type VID 1 and only when curGeomInfo
                                        ' supplies a point list.
                                        If curGeomInfo.KernelPointColl Is Nothing = False Then
                                            ' With two or more points the formula gets Nothing
                                            ' even under theme type VID 1. A position-dependent
                                            ' formula therefore only works for single-point
                                            ' geometries.
                                            If curGeomInfo.KernelPointColl.Count = 1 Then
                                                ' Index 0 addresses the list's only element, which
                                                ' exists because the count test just above requires
                                                ' exactly one.
                                                kernelGeomBase = curGeomInfo.KernelPointColl(0)
                                            End If
                                        End If
                                    End If

                                    ' The representation's draw scale is passed so that
                                    ' scale-dependent filter formulas evaluate per representation.
                                    AttrsEvalFilter = KernelConnDoc.Kernel_FormulaEval(curDrawFunc.OOCDrawFuncPropsA.DrawFilterEval,
                                                    curGeomInfo.OOCAttributes,
                                                    kernelGeomBase,
                                                    OOCDispRepInfo.DrawScale,
                                                    Nothing)

                                    ' A formula error is reported but the draw function still
                                    ' runs, so a failing filter draws rather than hides.
                                    If AttrsEvalFilter.ToUpper.StartsWith("ERROR") Then
                                        ' The message quotes the formula and puts the evaluation
                                        ' text on a new line, so the log shows both what was
                                        ' evaluated and what came back. Because the ERROR test
                                        ' upper-cases the result first, "Error: ..." and "error
                                        ' ..." are caught as well.
                                        MessageAdd2("Fehler bei Formelauswertung des Filters '" & curDrawFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & vbNewLine & AttrsEvalFilter)
                                        ' This keeps the True that bFilterDrawFunc had from its
                                        ' declaration, so an erroneous formula leads to drawing.
                                        bFilterDrawFunc = True
                                    Else
                                        ' Only a result starting with TRUE, in any letter case,
                                        ' draws. "True" and "TRUE" draw, while "False", "1" or an
                                        ' empty result skip this draw function.
                                        If AttrsEvalFilter.ToUpper.StartsWith("TRUE") Then
                                            ' The ERROR test runs first, so a result can only
                                            ' reach this branch if it does not start with ERROR.
                                            bFilterDrawFunc = True
                                        Else
                                            ' A hidden result affects only this draw function for
                                            ' this geometry. bFilterDrawFunc is declared with True
                                            ' inside the loop, so the next draw function starts
                                            ' from True again.
                                            bFilterDrawFunc = False
                                        End If

                                    End If
                                End If

                            End If

                            ' This is the last configuration gate. The draw function has passed
                            ' the erased test, the neighbour-only filter, the create-filter or
                            ' Active test and the formula filter. The done-handles check that
                            ' follows decides whether this geometry was already drawn by it.
                            If bFilterDrawFunc = True Then

                                ' The default True lets a geometry draw unless this draw
                                ' function's done-handles collection already holds its ExternalID
                                ' key. That test happens only in the branch where the collection
                                ' already existed.
                                Dim bOOCDrawFuncGeom As Boolean = True

                                ' Both branches that follow assign this variable, so it refers to
                                ' this draw function's collection before any case passes it to
                                ' prepareBasePolyDissolved.
                                Dim colOOCGeomHandles As Collection

                                ' pGeomDrawDoneHandles holds one inner collection per draw
                                ' function, keyed "TORTERIOKey_" plus the draw-function ID. The
                                ' inner collection is created on first use.
                                If KernelConnDoc.pGeomDrawDoneHandles.Contains("TORTERIOKey_" & curDrawFunc.ID.ToString) = False Then
                                    ' The first geometry seen for a draw function gets an empty
                                    ' collection, so it needs no skip test.
                                    colOOCGeomHandles = New Collection
                                    ' The collection is stored under the same key the Contains
                                    ' test used. Every later geometry of this draw function
                                    ' therefore takes the other branch and sees this same
                                    ' collection object.
                                    KernelConnDoc.pGeomDrawDoneHandles.Add(colOOCGeomHandles, "TORTERIOKey_" & curDrawFunc.ID.ToString)
                                Else
                                    ' The keyed read returns the stored collection object itself,
                                    ' so entries recorded in it for earlier geometries are visible
                                    ' here.
                                    colOOCGeomHandles = KernelConnDoc.pGeomDrawDoneHandles("TORTERIOKey_" & curDrawFunc.ID.ToString)

                                    ' Inner keys are the hex ExternalID; for example, ExternalID
                                    ' 255 gives "TORTERIOKey_FF". A geometry already listed is not
                                    ' drawn again by this draw function. This routine only reads
                                    ' the inner collection and hands it to
                                    ' prepareBasePolyDissolved in the dissolved cases.
                                    If colOOCGeomHandles.Contains("TORTERIOKey_" & Hex(curGeomInfo.ExternalID)) Then
                                        ' A skipped geometry gets no preparation, no drawing and
                                        ' no result entries from this draw function. The object's
                                        ' other draw functions are still evaluated for it.
                                        bOOCDrawFuncGeom = False
                                    End If

                                End If

                                ' Everything from here to the tagging of results runs once per
                                ' draw function and geometry that passed all gates.
                                If bOOCDrawFuncGeom = True Then

                                    Dim curOOCDrawFuncPropsA As OOCObjectDrawFuncPropA
                                    ' The draw function's own property set is used unless it is
                                    ' Nothing.
                                    curOOCDrawFuncPropsA = curDrawFunc.OOCDrawFuncPropsA

                                    ' Without configured properties, a default property set built
                                    ' from the object's configuration is handed to the drawing
                                    ' routines.
                                    If curOOCDrawFuncPropsA Is Nothing = True Then
                                        ' The replacement is built from curOOCObject.OOCConfigData
                                        ' with Nothing as the second argument. It is held only in
                                        ' the local variable and not stored on curDrawFunc, so the
                                        ' next geometry builds its own.
                                        curOOCDrawFuncPropsA = New OOCObjectDrawFuncPropA(curOOCObject.OOCConfigData, Nothing)
                                        ' default
                                    End If

                                    ' Most drawing routines return into myOOCGeomInfoColl, while
                                    ' the annotation cases return into objColl; the two are tagged
                                    ' differently below.
                                    Dim myOOCGeomInfoColl As New Collection

                                    ' objColl starts empty. The tagging step after the Select
                                    ' therefore finds Count 0 for every case that does not fill
                                    ' it, and only the two annotation cases do.
                                    Dim objColl As New Collection


                                    ' The split collections start as Nothing. They go through the
                                    ' prepare call into the drawing routine, so the routine sees
                                    ' whatever state the prepare call leaves in them.
                                    Dim BaseSplit_spur_breite_entf As DBObjectCollection = Nothing
                                    ' These are declared with = Nothing inside the draw branch.
                                    ' Each draw function therefore starts from fresh values, and
                                    ' no split result from an earlier draw function carries over.
                                    Dim BaseSplit_entf_lage As DBObjectCollection = Nothing
                                    ' Only prepareBasePolyDissolved is given this value, so in the
                                    ' prepareBasePoly cases it reaches the drawing routine as an
                                    ' empty string.
                                    Dim BaseSplit_entf_vertice As String = ""
                                    ' The angle starts at 0.0 for every draw function and travels
                                    ' the same way as the split collections. The # suffix makes
                                    ' the literal a Double.
                                    Dim BaseSplit_entf_winkel As Double = 0.0#

                                    ' falls die Zeichenfunktion einer Prozedur gleich
                                    ' dann Prozedur mit ensprechenden Parametern aufrufen!
                                    Select Case CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString.ToUpper

                                        ' The case labels are upper-cased like the selector, so
                                        ' draw-function names match regardless of their letter
                                        ' case in the configuration.
                                        Case CStr("PLine").ToUpper

                                            ' bSubType records only that sub-objects exist.
                                            ' Whether the first one has a polyline draw function
                                            ' for this representation is decided separately.
                                            Dim bSubType As Boolean
                                            Dim subType As Integer
                                            Dim subDrawFuncPLine As OOCObjectDrawFunc

                                            ' Only the first sub-object (Collection index 1)
                                            ' decides how the polyline is drawn.
                                            bSubType = Not curGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso curGeomInfo.OOCObject.OOCSubObjects.Count > 0
                                            ' These are set explicitly because Dim without an
                                            ' initializer inside the loop would otherwise keep the
                                            ' values from an earlier draw function or geometry.
                                            subType = 0
                                            subDrawFuncPLine = Nothing

                                            ' When there are no sub-objects, subType stays 0 and
                                            ' the object's own polyline is drawn with its own
                                            ' properties.
                                            If bSubType Then

                                                ' The sub-object is taken from
                                                ' curGeomInfo.OOCObject, the object held by the
                                                ' geometry info, and not from curOOCObject, which
                                                ' was found through the attribute.
                                                Dim oCKST As OOCObject = curGeomInfo.OOCObject.OOCSubObjects.Item(1)
                                                ' The representation ID is converted with CInt for
                                                ' the lookup. A sub-object's draw function can only
                                                ' take over if it belongs to the same representation
                                                ' as this draw function.
                                                Dim subOOCDrawFunc As OOCObjectDrawFunc = getSubDrawFuncPLine(oCKST, CInt(OOCDispRepInfo.ID))

                                                ' subType 0 draws the object's own polyline with its
                                                ' own properties. 1 and 2 draw it with the
                                                ' sub-object's PLine or PLineDissolved properties.
                                                ' -1 draws nothing because the sub-object has no
                                                ' polyline draw function for this representation. A
                                                ' sub-object draw function with any other property
                                                ' type leaves subType at 0.
                                                If Not subOOCDrawFunc Is Nothing Then

                                                    ' The sub-type property set is held as Object and
                                                    ' told apart by its exact runtime type.
                                                    ' GetType.Equals does not match derived types, so a
                                                    ' subclass of either property type counts as
                                                    ' neither.
                                                    Dim DrawFuncPropsSubType As Object = subOOCDrawFunc.OOCDrawFuncPropsSubType

                                                    ' Example: if the first sub-object's polyline draw
                                                    ' function carries OOCObjectDrawFuncProps_PLine
                                                    ' properties, subType becomes 1 and those properties
                                                    ' replace the object's own in the drawing call.
                                                    If DrawFuncPropsSubType.GetType.Equals(GetType(OOCObjectDrawFuncProps_PLine)) Then

                                                        subType = 1
                                                        ' Keeping the sub-object's draw function allows the
                                                        ' drawing call to read its OOCDrawFuncPropsA instead
                                                        ' of curOOCDrawFuncPropsA.
                                                        subDrawFuncPLine = subOOCDrawFunc

                                                    ElseIf DrawFuncPropsSubType.GetType.Equals(GetType(OOCObjectDrawFuncProps_PLineDissolved)) Then
                                                        subType = 2
                                                        ' The reference is kept for the same reason as for
                                                        ' subType 1. Both cases go to the same drawing
                                                        ' routine.
                                                        subDrawFuncPLine = subOOCDrawFunc
                                                    End If

                                                Else

                                                    ' The object has sub-objects, but the first one
                                                    ' offers no polyline draw function for this
                                                    ' representation. The object's own polyline is then
                                                    ' suppressed instead of falling back to its own
                                                    ' properties.
                                                    subType = -1

                                                End If

                                            End If

                                            ' Nothing is prepared or drawn when subType is -1.
                                            If subType >= 0 Then

                                                ' For PLine the base polyline is prepared with the
                                                ' last argument False. Band passes True, and the
                                                ' symbol, block and extrusion cases pass True only
                                                ' for Geomap themes.
                                                If prepareBasePoly(KernelConnDoc,
                                                                   KernelGeomObj,
                                                                   curDrawFunc,
                                                                   BaseSplit_spur_breite_entf,
                                                                   BaseSplit_entf_lage,
                                                                   True,
                                                                   BaseSplit_entf_winkel,
                                                                   False) = True Then

                                                    ' sType = 0, eigenes Polyline aus Geometrie
                                                    ' sType = 1, Polyline aus SubObject

                                                    Select Case subType

                                                        ' This empty case cannot be reached, because the
                                                        ' surrounding test already requires subType 0 or
                                                        ' higher.
                                                        Case -1

                                                        Case 0
                                                            ' The object's own property set is passed, so an
                                                            ' object without sub-objects draws exactly as if
                                                            ' sub-objects did not exist.
                                                            myOOCGeomInfoColl = OOCDrawObjectSingle_PLine(KernelConnDoc,
                                                                                                          TrAct,
                                                                                                          curGeomInfo,
                                                                                                          KernelGeomObj,
                                                                                                          OOCDispRepInfo,
                                                                                                          curOOCDrawFuncPropsA,
                                                                                                          BaseSplit_spur_breite_entf,
                                                                                                          BaseSplit_entf_lage,
                                                                                                          BaseSplit_entf_winkel,
                                                                                                          BaseSplit_entf_vertice)
                                                        ' Cases 1 and 2 call the same routine as case 0;
                                                        ' only the property set, taken from the sub-object,
                                                        ' differs.
                                                        Case 1
                                                            ' subDrawFuncPLine was assigned together with
                                                            ' subType 1, so it is set whenever this case runs.
                                                            myOOCGeomInfoColl = OOCDrawObjectSingle_PLine(KernelConnDoc,
                                                                                                          TrAct,
                                                                                                          curGeomInfo,
                                                                                                          KernelGeomObj,
                                                                                                          OOCDispRepInfo,
                                                                                                          CType(subDrawFuncPLine, OOCObjectDrawFunc).OOCDrawFuncPropsA,
                                                                                                          BaseSplit_spur_breite_entf,
                                                                                                          BaseSplit_entf_lage,
                                                                                                          BaseSplit_entf_winkel,
                                                                                                          BaseSplit_entf_vertice)

                                                        Case 2
                                                            ' The PLineDissolved properties of the sub-object go
                                                            ' to the plain polyline routine. The base polyline
                                                            ' was still prepared with prepareBasePoly, not with
                                                            ' the dissolved preparation.
                                                            myOOCGeomInfoColl = OOCDrawObjectSingle_PLine(KernelConnDoc,
                                                                                                          TrAct,
                                                                                                          curGeomInfo,
                                                                                                          KernelGeomObj,
                                                                                                          OOCDispRepInfo,
                                                                                                          CType(subDrawFuncPLine, OOCObjectDrawFunc).OOCDrawFuncPropsA,
                                                                                                          BaseSplit_spur_breite_entf,
                                                                                                          BaseSplit_entf_lage,
                                                                                                          BaseSplit_entf_winkel,
                                                                                                          BaseSplit_entf_vertice)

                                                    End Select
                                                End If
                                            End If

                                        ' The dissolved variants use prepareBasePolyDissolved,
                                        ' which also receives this draw function's done-handles
                                        ' collection.
                                        Case CStr("OutlineDissolved").ToUpper
                                            ' The dissolved preparation also receives
                                            ' colOOCGeomHandles and BaseSplit_entf_vertice. Here
                                            ' the tenth argument is False, whereas BandDissolved,
                                            ' FillDissolved, SymbFollowLineDissolved and
                                            ' SymbAtLineVertexDissolved pass True. The last two
                                            ' flags, False and True, are the same in all five
                                            ' dissolved calls.
                                            If prepareBasePolyDissolved(KernelConnDoc,
                                                                        KernelGeomObj,
                                                                        curDrawFunc,
                                                                        colOOCGeomHandles,
                                                                        BaseSplit_spur_breite_entf,
                                                                        BaseSplit_entf_lage,
                                                                        BaseSplit_entf_vertice,
                                                                        True,
                                                                        BaseSplit_entf_winkel,
                                                                        False,
                                                                        False,
                                                                        True) = True Then
                                                ' The dissolved outline uses the same polyline
                                                ' routine as PLine. The difference lies only in how
                                                ' the base polyline and the vertex string were
                                                ' prepared.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_PLine(KernelConnDoc,
                                                                                              TrAct,
                                                                                              curGeomInfo,
                                                                                              KernelGeomObj,
                                                                                              OOCDispRepInfo,
                                                                                              curOOCDrawFuncPropsA,
                                                                                              BaseSplit_spur_breite_entf,
                                                                                              BaseSplit_entf_lage,
                                                                                              BaseSplit_entf_winkel,
                                                                                              BaseSplit_entf_vertice)
                                            End If

                                        Case CStr("Band").ToUpper

                                            ' Every prepareBasePoly call in this routine passes
                                            ' True in the sixth position. Band is the only one
                                            ' that sets the last argument to True regardless of
                                            ' the theme type.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               True) = True Then

                                                ' The band routine takes the same ten arguments as
                                                ' the polyline routine, including the split
                                                ' collections and angle left by the preparation.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_Band(KernelConnDoc,
                                                                                             TrAct,
                                                                                             curGeomInfo,
                                                                                             KernelGeomObj,
                                                                                             OOCDispRepInfo,
                                                                                             curOOCDrawFuncPropsA,
                                                                                             BaseSplit_spur_breite_entf,
                                                                                             BaseSplit_entf_lage,
                                                                                             BaseSplit_entf_winkel,
                                                                                             BaseSplit_entf_vertice)
                                            End If

                                        Case CStr("BandDissolved").ToUpper

                                            ' BandDissolved passes True in the tenth position,
                                            ' like the fill and symbol dissolved cases, and unlike
                                            ' OutlineDissolved.
                                            If prepareBasePolyDissolved(KernelConnDoc,
                                                                        KernelGeomObj,
                                                                        curDrawFunc,
                                                                        colOOCGeomHandles,
                                                                        BaseSplit_spur_breite_entf,
                                                                        BaseSplit_entf_lage,
                                                                        BaseSplit_entf_vertice,
                                                                        True,
                                                                        BaseSplit_entf_winkel,
                                                                        True,
                                                                        False,
                                                                        True) = True Then

                                                ' The plain and dissolved band use the same drawing
                                                ' routine and differ only in the preparation step.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_Band(KernelConnDoc,
                                                                                             TrAct,
                                                                                             curGeomInfo,
                                                                                             KernelGeomObj,
                                                                                             OOCDispRepInfo,
                                                                                             curOOCDrawFuncPropsA,
                                                                                             BaseSplit_spur_breite_entf,
                                                                                             BaseSplit_entf_lage,
                                                                                             BaseSplit_entf_winkel,
                                                                                             BaseSplit_entf_vertice)
                                            End If


                                        ' FillSingle chooses among three outcomes from the first
                                        ' sub-object. With no sub-objects or a Hatch sub-object it
                                        ' draws the object's own fill, with HatchSegmented it
                                        ' draws a segmented fill with the sub-object's properties,
                                        ' and in every other case it draws nothing.
                                        Case CStr("FillSingle").ToUpper
                                            ' suchen, ob SubObjects vorhanden!
                                            Dim subType As Integer = -1
                                            ' Unlike PLine, subType starts at -1 here, so a
                                            ' sub-object draw function whose property type is
                                            ' neither Hatch nor HatchSegmented draws nothing.
                                            Dim bSubType As Boolean = Not curGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso curGeomInfo.OOCObject.OOCSubObjects.Count > 0
                                            ' This is set only when the sub-object has
                                            ' HatchSegmented properties, and it is read only in
                                            ' that branch.
                                            Dim subDrawFuncFill_SegmentedFill As OOCObjectDrawFunc = Nothing

                                            If bSubType Then

                                                ' As for PLine, only the first sub-object, Item(1),
                                                ' is consulted.
                                                Dim oCKST As OOCObject = curGeomInfo.OOCObject.OOCSubObjects.Item(1)
                                                ' The fill draw function of the sub-object is looked
                                                ' up for the same representation ID as this draw
                                                ' function, converted with CInt.
                                                Dim subOOCDrawFunc As OOCObjectDrawFunc = OOCDrawObjectSingle_getSubDrawFuncFill(oCKST, CInt(OOCDispRepInfo.ID))

                                                If Not subOOCDrawFunc Is Nothing Then

                                                    Dim DrawFuncPropsSubType As Object = subOOCDrawFunc.OOCDrawFuncPropsSubType

                                                    ' An exact type comparison is used, so a subclass of
                                                    ' the Hatch property type does not set subType 1.
                                                    If DrawFuncPropsSubType.GetType.Equals(GetType(OOCObjectDrawFuncProps_Hatch)) Then

                                                        ' No reference to the sub-object's draw function is
                                                        ' kept here, because this outcome draws with the
                                                        ' object's own properties.
                                                        subType = 1

                                                    ElseIf DrawFuncPropsSubType.GetType.Equals(GetType(OOCObjectDrawFuncProps_HatchSegmented)) Then
                                                        subType = 2

                                                        ' The reference is kept because the segmented fill
                                                        ' call reads the sub-object's OOCDrawFuncPropsA.
                                                        subDrawFuncFill_SegmentedFill = subOOCDrawFunc
                                                    End If

                                                Else

                                                    ' This repeats the initial -1, and with subType -1
                                                    ' neither of the drawing branches that follow runs.
                                                    subType = -1

                                                End If

                                            Else

                                                ' Example: an object whose OOCSubObjects is Nothing
                                                ' or empty gets subType 0 and draws an ordinary
                                                ' fill.
                                                subType = 0

                                            End If


                                            ' Without sub-objects (0) or with a Hatch sub-object
                                            ' (1), the fill uses this draw function's own
                                            ' properties; the sub-object's Hatch properties are
                                            ' not passed on.
                                            If subType = 0 OrElse subType = 1 Then

                                                ' The ordinary fill prepares its base polyline with
                                                ' the last argument False, the same as PLine and the
                                                ' block fills.
                                                If prepareBasePoly(KernelConnDoc,
                                                                   KernelGeomObj,
                                                                   curDrawFunc,
                                                                   BaseSplit_spur_breite_entf,
                                                                   BaseSplit_entf_lage,
                                                                   True,
                                                                   BaseSplit_entf_winkel,
                                                                   False) = True Then

                                                    ' Both the no-sub-object case and the Hatch case
                                                    ' arrive here with curOOCDrawFuncPropsA.
                                                    myOOCGeomInfoColl = OOCDrawObjectSingle_Fill(KernelConnDoc,
                                                                                                 TrAct,
                                                                                                 curGeomInfo,
                                                                                                 KernelGeomObj,
                                                                                                 OOCDispRepInfo,
                                                                                                 curOOCDrawFuncPropsA,
                                                                                                 BaseSplit_spur_breite_entf,
                                                                                                 BaseSplit_entf_lage,
                                                                                                 BaseSplit_entf_winkel,
                                                                                                 BaseSplit_entf_vertice)

                                                End If

                                            ElseIf subType = 2 Then

                                                ' The segmented fill prepares no base polyline here
                                                ' and uses the sub-object's properties. Its last
                                                ' argument is False, whereas a FillSingleSegmented
                                                ' draw function itself passes True at 633.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_FillSingleSegmented(KernelConnDoc,
                                                                                                            TrAct,
                                                                                                            curGeomInfo,
                                                                                                            KernelGeomObj,
                                                                                                            OOCDispRepInfo,
                                                                                                            subDrawFuncFill_SegmentedFill.OOCDrawFuncPropsA,
                                                                                                            False)

                                            End If

                                        Case CStr("FillSingleBlocks").ToUpper
                                            ' The block fill prepares the base polyline exactly as
                                            ' FillSingle does, with the last argument False.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               False) = True Then

                                                ' The 2D and 3D block fills share one routine, and
                                                ' only the last argument differs: False here and
                                                ' True for FillSingleBlocks3D.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_FillBlocks(KernelConnDoc,
                                                                                                   TrAct,
                                                                                                   curGeomInfo,
                                                                                                   KernelGeomObj,
                                                                                                   OOCDispRepInfo,
                                                                                                   curOOCDrawFuncPropsA,
                                                                                                   BaseSplit_spur_breite_entf,
                                                                                                   BaseSplit_entf_lage,
                                                                                                   BaseSplit_entf_winkel,
                                                                                                   BaseSplit_entf_vertice,
                                                                                                   False)
                                            End If

                                        Case CStr("FillSingleBlocks3D").ToUpper
                                            ' The preparation is identical to FillSingleBlocks.
                                            ' Only the final flag of the drawing call differs.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               False) = True Then

                                                ' True as the last argument selects the 3D block
                                                ' fill in the shared routine.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_FillBlocks(KernelConnDoc,
                                                                                                   TrAct,
                                                                                                   curGeomInfo,
                                                                                                   KernelGeomObj,
                                                                                                   OOCDispRepInfo,
                                                                                                   curOOCDrawFuncPropsA,
                                                                                                   BaseSplit_spur_breite_entf,
                                                                                                   BaseSplit_entf_lage,
                                                                                                   BaseSplit_entf_winkel,
                                                                                                   BaseSplit_entf_vertice,
                                                                                                   True)
                                            End If

                                        Case CStr("FillDissolved").ToUpper
                                            ' FillDissolved uses the same dissolved preparation
                                            ' flags as BandDissolved.
                                            If prepareBasePolyDissolved(KernelConnDoc,
                                                                        KernelGeomObj,
                                                                        curDrawFunc,
                                                                        colOOCGeomHandles,
                                                                        BaseSplit_spur_breite_entf,
                                                                        BaseSplit_entf_lage,
                                                                        BaseSplit_entf_vertice,
                                                                        True,
                                                                        BaseSplit_entf_winkel,
                                                                        True,
                                                                        False,
                                                                        True) = True Then

                                                ' The dissolved fill goes to the same fill routine
                                                ' as FillSingle. Sub-objects are not consulted in
                                                ' this case.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_Fill(KernelConnDoc,
                                                                                             TrAct,
                                                                                             curGeomInfo,
                                                                                             KernelGeomObj,
                                                                                             OOCDispRepInfo,
                                                                                             curOOCDrawFuncPropsA,
                                                                                             BaseSplit_spur_breite_entf,
                                                                                             BaseSplit_entf_lage,
                                                                                             BaseSplit_entf_winkel,
                                                                                             BaseSplit_entf_vertice)
                                            End If

                                        Case CStr("SymbFollowLine").ToUpper
                                            ' The Geomap test is evaluated on each call from the
                                            ' geometry's own theme, so the last argument is True
                                            ' only for geometries of a Geomap theme.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               KernelGeomObj.Theme.Type = OOCConfig.OOCConfigData.OOCTheme.eThemeType.Geomap _
                                                                ) = True Then

                                                ' The last three flags of this routine are (True,
                                                ' False, False) for SetBlock_Start, (False, True,
                                                ' False) for SetBlock_End and (False, False, True)
                                                ' for SymbFollowLine3D. The plain and dissolved
                                                ' variants pass all False.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc,
                                                 TrAct,
                                                 curGeomInfo,
                                                 KernelGeomObj,
                                                 OOCDispRepInfo,
                                                 curOOCDrawFuncPropsA,
                                                 BaseSplit_spur_breite_entf,
                                                 BaseSplit_entf_lage,
                                                 BaseSplit_entf_winkel,
                                                 BaseSplit_entf_vertice,
                                                False,
                                                False,
                                                False)
                                            End If

                                        ' SymbFollowLine3D shares the preparation and the drawing
                                        ' routine with SymbFollowLine.
                                        Case CStr("SymbFollowLine3D").ToUpper
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               KernelGeomObj.Theme.Type = OOCConfig.OOCConfigData.OOCTheme.eThemeType.Geomap _
                                                                ) = True Then

                                                ' The third of the trailing flags is True here,
                                                ' which selects the 3D variant in the shared
                                                ' routine.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc,
                                                 TrAct,
                                                 curGeomInfo,
                                                 KernelGeomObj,
                                                 OOCDispRepInfo,
                                                 curOOCDrawFuncPropsA,
                                                 BaseSplit_spur_breite_entf,
                                                 BaseSplit_entf_lage,
                                                 BaseSplit_entf_winkel,
                                                 BaseSplit_entf_vertice,
                                                False,
                                                False,
                                                True)

                                            End If

                                        Case CStr("SymbFollowLineDissolved").ToUpper
                                            ' The dissolved symbol line passes colOOCGeomHandles
                                            ' to the preparation, like the other dissolved cases.
                                            If prepareBasePolyDissolved(KernelConnDoc,
                                                                        KernelGeomObj,
                                                                        curDrawFunc,
                                                                        colOOCGeomHandles,
                                                                        BaseSplit_spur_breite_entf,
                                                                        BaseSplit_entf_lage,
                                                                        BaseSplit_entf_vertice,
                                                                        True,
                                                                        BaseSplit_entf_winkel,
                                                                        True,
                                                                        False,
                                                                        True) = True Then

                                                ' With all trailing flags False, the dissolved
                                                ' variant draws like the plain SymbFollowLine, using
                                                ' the dissolved preparation's result.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc,
                                                 TrAct,
                                                 curGeomInfo,
                                                 KernelGeomObj,
                                                 OOCDispRepInfo,
                                                 curOOCDrawFuncPropsA,
                                                 BaseSplit_spur_breite_entf,
                                                 BaseSplit_entf_lage,
                                                 BaseSplit_entf_winkel,
                                                 BaseSplit_entf_vertice,
                                                False,
                                                False,
                                                False)

                                            End If


                                        Case CStr("SetBlock_Start").ToUpper
                                            ' SetBlock_Start goes through the same preparation as
                                            ' the symbol lines, including the Geomap-dependent
                                            ' last argument.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               KernelGeomObj.Theme.Type = OOCConfig.OOCConfigData.OOCTheme.eThemeType.Geomap _
                                                                ) = True Then

                                                ' True in the first trailing flag makes the shared
                                                ' symbol routine handle the line start.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc,
                                                 TrAct,
                                                 curGeomInfo,
                                                 KernelGeomObj,
                                                 OOCDispRepInfo,
                                                 curOOCDrawFuncPropsA,
                                                 BaseSplit_spur_breite_entf,
                                                 BaseSplit_entf_lage,
                                                 BaseSplit_entf_winkel,
                                                 BaseSplit_entf_vertice,
                                                True,
                                                False,
                                                False)

                                            End If

                                        Case CStr("SetBlock_End").ToUpper
                                            ' SetBlock_End mirrors SetBlock_Start and differs only
                                            ' in the trailing flags of the drawing call.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               KernelGeomObj.Theme.Type = OOCConfig.OOCConfigData.OOCTheme.eThemeType.Geomap _
                                                                ) = True Then

                                                ' True in the second trailing flag makes the shared
                                                ' symbol routine handle the line end.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbFollowLine(KernelConnDoc,
                                                 TrAct,
                                                 curGeomInfo,
                                                 KernelGeomObj,
                                                 OOCDispRepInfo,
                                                 curOOCDrawFuncPropsA,
                                                 BaseSplit_spur_breite_entf,
                                                 BaseSplit_entf_lage,
                                                 BaseSplit_entf_winkel,
                                                 BaseSplit_entf_vertice,
                                                False,
                                                True,
                                                False)

                                            End If

                                        Case CStr("FillSingleSegmented").ToUpper

                                            ' Called directly as its own draw function, the
                                            ' segmented fill needs no base polyline preparation
                                            ' and uses the draw function's own properties with
                                            ' True as its last argument.
                                            myOOCGeomInfoColl = OOCDrawObjectSingle_FillSingleSegmented(KernelConnDoc,
                                                                                                      TrAct,
                                                                                                      curGeomInfo,
                                                                                                      KernelGeomObj,
                                                                                                      OOCDispRepInfo,
                                                                                                      curOOCDrawFuncPropsA,
                                                                                                      True)

                                        Case CStr("SetBlock").ToUpper

                                            ' SetBlock is skipped unless all scales are shown or
                                            ' the geometry is shown at this draw scale. SetBlock3D
                                            ' at 777 has no such check.
                                            If KernelConnDoc.OOCScalesToShow_DispRepShowAll = True OrElse
                                                    curGeomInfo.getShowByScale(OOCDispRepInfo.DrawScale) Then

                                                ' False as the last argument selects the 2D variant
                                                ' of the shared block routine, and SetBlock3D passes
                                                ' True.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SetBlock(KernelConnDoc,
                                                                                                 TrAct,
                                                                                                 curGeomInfo,
                                                                                                 KernelGeomObj,
                                                                                                 OOCDispRepInfo,
                                                                                                 curOOCDrawFuncPropsA,
                                                                                                 False)

                                            End If

                                        Case CStr("SymbAtLineVertex").ToUpper
                                            ' The vertex symbols are prepared like the symbol
                                            ' lines, with the Geomap-dependent last argument.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               KernelGeomObj.Theme.Type = OOCConfig.OOCConfigData.OOCTheme.eThemeType.Geomap _
                                                                ) = True Then
                                                ' The vertex routine takes the same ten arguments as
                                                ' the polyline routine.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbAtVertex(KernelConnDoc,
                                                                                                     TrAct,
                                                                                                     curGeomInfo,
                                                                                                     KernelGeomObj,
                                                                                                     OOCDispRepInfo,
                                                                                                     curOOCDrawFuncPropsA,
                                                                                                     BaseSplit_spur_breite_entf,
                                                                                                     BaseSplit_entf_lage,
                                                                                                     BaseSplit_entf_winkel,
                                                                                                     BaseSplit_entf_vertice)
                                            End If

                                        Case CStr("SymbAtLineVertexDissolved").ToUpper
                                            ' The dissolved vertex symbols use the common
                                            ' dissolved flags True, True, False, True after the
                                            ' angle.
                                            If prepareBasePolyDissolved(KernelConnDoc,
                                                                        KernelGeomObj,
                                                                        curDrawFunc,
                                                                        colOOCGeomHandles,
                                                                        BaseSplit_spur_breite_entf,
                                                                        BaseSplit_entf_lage,
                                                                        BaseSplit_entf_vertice,
                                                                        True,
                                                                        BaseSplit_entf_winkel,
                                                                        True,
                                                                        False,
                                                                        True) = True Then

                                                ' The plain and dissolved vertex symbols share this
                                                ' drawing routine.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_SymbAtVertex(KernelConnDoc,
                                                                                                     TrAct,
                                                                                                     curGeomInfo,
                                                                                                     KernelGeomObj,
                                                                                                     OOCDispRepInfo,
                                                                                                     curOOCDrawFuncPropsA,
                                                                                                     BaseSplit_spur_breite_entf,
                                                                                                     BaseSplit_entf_lage,
                                                                                                     BaseSplit_entf_winkel,
                                                                                                     BaseSplit_entf_vertice)
                                            End If

                                        Case CStr("Extrude").ToUpper
                                            ' Extrude uses the Geomap-dependent last argument,
                                            ' like the symbol and vertex cases.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               KernelGeomObj.Theme.Type = OOCConfig.OOCConfigData.OOCTheme.eThemeType.Geomap _
                                                                ) = True Then

                                                ' Instead of the vertex string, Extrude receives the
                                                ' draw-function ID and the representation's
                                                ' DrawScale.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_Extrude(KernelConnDoc,
                                                                                                TrAct,
                                                                                                curGeomInfo,
                                                                                                KernelGeomObj,
                                                                                                OOCDispRepInfo,
                                                                                                curOOCDrawFuncPropsA,
                                                                                                curDrawFunc.ID,
                                                                                                BaseSplit_spur_breite_entf,
                                                                                                BaseSplit_entf_lage,
                                                                                                BaseSplit_entf_winkel,
                                                                                                OOCDispRepInfo.DrawScale)
                                            End If

                                        Case CStr("DgmSplit").ToUpper
                                            ' DgmSplit prepares with the last argument False, the
                                            ' same as PLine and the fills.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               False) = True Then

                                                ' The draw-function ID is added as an eleventh
                                                ' argument after the usual ten.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_DgmSplit(KernelConnDoc,
                                                                                                 TrAct,
                                                                                                 curGeomInfo,
                                                                                                 KernelGeomObj,
                                                                                                 OOCDispRepInfo,
                                                                                                 curOOCDrawFuncPropsA,
                                                                                                 BaseSplit_spur_breite_entf,
                                                                                                 BaseSplit_entf_lage,
                                                                                                 BaseSplit_entf_winkel,
                                                                                                 BaseSplit_entf_vertice,
                                                                                                 curDrawFunc.ID)

                                            End If

                                        Case CStr("DgmGrading").ToUpper
                                            ' DgmGrading uses the same preparation as DgmSplit.
                                            If prepareBasePoly(KernelConnDoc,
                                                               KernelGeomObj,
                                                               curDrawFunc,
                                                               BaseSplit_spur_breite_entf,
                                                               BaseSplit_entf_lage,
                                                               True,
                                                               BaseSplit_entf_winkel,
                                                               False) = True Then

                                                ' Grading receives both the draw-function ID and the
                                                ' DrawScale after the usual ten arguments.
                                                myOOCGeomInfoColl = OOCDrawObjectSingle_DgmGrading(KernelConnDoc,
                                                                                                 TrAct,
                                                                                                 curGeomInfo,
                                                                                                 KernelGeomObj,
                                                                                                 OOCDispRepInfo,
                                                                                                 curOOCDrawFuncPropsA,
                                                                                                 BaseSplit_spur_breite_entf,
                                                                                                 BaseSplit_entf_lage,
                                                                                                 BaseSplit_entf_winkel,
                                                                                                 BaseSplit_entf_vertice,
                                                                                                 curDrawFunc.ID,
                                                                                                 OOCDispRepInfo.DrawScale)

                                            End If

                                        Case CStr("SetBlock3D").ToUpper
                                            ' SetBlock3D runs without base polyline preparation
                                            ' and without the scale test that SetBlock applies,
                                            ' and passes True to select the 3D variant.
                                            myOOCGeomInfoColl = OOCDrawObjectSingle_SetBlock(KernelConnDoc,
                                                                                             TrAct,
                                                                                             curGeomInfo,
                                                                                             KernelGeomObj,
                                                                                             OOCDispRepInfo,
                                                                                             curOOCDrawFuncPropsA,
                                                                                             True)
                                        Case CStr("AnnotationText").ToUpper
                                            ' AnnoColl is filled by prepareAnnotations, and the
                                            ' text routine runs only when that preparation
                                            ' succeeds.
                                            Dim AnnoColl As Collection = Nothing
                                            ' prepareAnnotations receives the representation's
                                            ' DrawScale and fills AnnoColl. When it returns False,
                                            ' objColl keeps its empty initial collection.
                                            If prepareAnnotations(KernelConnDoc, TrAct, curGeomInfo, KernelGeomObj, curOOCDrawFuncPropsA, AnnoColl, OOCDispRepInfo.DrawScale) = True Then
                                                ' The text routine's return value replaces objColl
                                                ' instead of adding to it. Its items are tagged
                                                ' later without the neighbour-depending flag.
                                                objColl = OOCDrawObjectSingle_AnnotationText(KernelConnDoc, TrAct, AnnoColl, KernelGeomObj, curOOCDrawFuncPropsA, OOCDispRepInfo)
                                            End If
                                        ' With the sub-object marker names, every sub-object that
                                        ' has an annotation draw function for this representation
                                        ' gets its own annotation. Each one after the first is
                                        ' shifted into a row or column beside the previous one.
                                        Case CStr("AnnotationBlock").ToUpper
                                            ' The two marker block names switch to sub-object
                                            ' annotations. The name ending in "/>>" shifts each
                                            ' further annotation in X with "/" separators, and the
                                            ' other one shifts it in Y. Any other block name draws
                                            ' a single annotation for the object itself.
                                            If curOOCDrawFuncPropsA.BlockName = "<<SubObjectAnnotations>>" OrElse curOOCDrawFuncPropsA.BlockName = "<<SubObjectAnnotations/>>" Then
                                                ' Without sub-objects, nothing is drawn for the
                                                ' marker names.
                                                If Not curGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso curGeomInfo.OOCObject.OOCSubObjects.Count > 0 Then
                                                    'OOCSubObjects
                                                    Dim Cl As New Collection
                                                    ' This copy is taken before prepareAnnotations, and
                                                    ' the object's sub-object list is set back to it at
                                                    ' 806 before the loop.
                                                    For ii As Integer = 1 To curGeomInfo.OOCObject.OOCSubObjects.Count
                                                        ' Cl is a separate collection holding the same
                                                        ' sub-object references. The loop further down
                                                        ' iterates over Cl, not over the object's property.
                                                        Cl.Add(curGeomInfo.OOCObject.OOCSubObjects.Item(ii))
                                                    Next

                                                    ' SplitLines is filled by prepareAnnotations and
                                                    ' passed unchanged to each sub-object's annotation
                                                    ' block call.
                                                    Dim SplitLines As Collection = Nothing
                                                    ' The gaps scale with the draw scale. At 1:500,
                                                    ' HorzSpace = 0.75 × 0.5 = 0.375 and VertSpace = 1.5
                                                    ' × 0.5 = 0.75 drawing units. HorzSpace spaces in Y,
                                                    ' and VertSpace spaces in X.
                                                    Dim HorzSpace As Double = 0.75 * (OOCDispRepInfo.DrawScale / 1000)
                                                    ' Both gaps are in drawing units and depend on
                                                    ' DrawScale divided by 1000. At 1:1000, HorzSpace is
                                                    ' 0.75 and VertSpace is 1.5.
                                                    Dim VertSpace As Double = 1.5 * (OOCDispRepInfo.DrawScale / 1000)
                                                    ' BaseSplitGeom stays Nothing until the first
                                                    ' sub-object annotation is drawn. The first one is
                                                    ' therefore not moved, and each later one is placed
                                                    ' relative to the previous box.
                                                    Dim BaseSplitGeom As Point2dCollection = Nothing
                                                    ' The origin is only a starting value. It is
                                                    ' replaced by the centre of the first drawn box
                                                    ' before any shift is computed, because shifts are
                                                    ' computed only once BaseSplitGeom is set.
                                                    Dim BaseSplitGeomBase As Point3d = Point3d.Origin
                                                    ' The flag is set only for this sub-object pass and
                                                    ' reset at 887. Under On Error Resume Next, an error
                                                    ' inside the pass does not skip the reset.
                                                    getAnnoByPolygon_whenNotGisControlled = True
                                                    ' prepareAnnotations runs while the flag is set, so
                                                    ' the flag's effect covers only this preparation and
                                                    ' the sub-object drawing within it.
                                                    If prepareAnnotations(KernelConnDoc, TrAct, curGeomInfo, KernelGeomObj, curOOCDrawFuncPropsA, SplitLines, OOCDispRepInfo.DrawScale) = True Then
                                                        ' The sub-object list of the object held by the
                                                        ' geometry info is assigned the copy taken before
                                                        ' prepareAnnotations.
                                                        curGeomInfo.OOCObject.OOCSubObjects = Cl
                                                        ' Sub-objects are processed in the copy's order, and
                                                        ' that order decides which annotation stays in place
                                                        ' and which are shifted.
                                                        For Each SO As OOCObject In Cl
                                                            ' Sub-objects without an annotation draw function
                                                            ' for this representation, or without properties,
                                                            ' are skipped and keep the previous box.
                                                            Dim subOOCDrawFunc As OOCObjectDrawFunc = getSubDrawFuncAnnotation(SO, CInt(OOCDispRepInfo.ID))
                                                            If subOOCDrawFunc Is Nothing = False Then
                                                                ' subDrawFuncPropsA comes from the sub-object's
                                                                ' annotation draw function, so every sub-object is
                                                                ' drawn with its own properties rather than the
                                                                ' marker draw function's.
                                                                Dim subDrawFuncPropsA As OOCObjectDrawFuncPropA = CType(subOOCDrawFunc, OOCObjectDrawFunc).OOCDrawFuncPropsA

                                                                ' Without properties the sub-object draws nothing,
                                                                ' and BaseSplitGeom keeps the previous box.
                                                                If subDrawFuncPropsA Is Nothing = False Then

                                                                    ' A fresh helper for each sub-object means it holds
                                                                    ' only the box points produced for this sub-object.
                                                                    Dim BaseSplitGeomHelp As Point2dCollection = New Point2dCollection
                                                                    ' The vector stays zero unless a previous box exists
                                                                    ' and the routine returned items. That zero case
                                                                    ' decides both the move step and the box rewrite.
                                                                    Dim MoveVector As Vector3d = New Vector3d(0, 0, 0)
                                                                    ' BaseSplitGeomHelp receives two box points per
                                                                    ' drawn item. The last argument tells the routine
                                                                    ' whether a previous box exists.
                                                                    Dim GeomColl As Collection = OOCDrawObjectSingle_AnnotationBlock(KernelConnDoc, TrAct, KernelGeomObj, SplitLines, subDrawFuncPropsA, OOCDispRepInfo, SO, BaseSplitGeomHelp, Not BaseSplitGeom Is Nothing)

                                                                    ' This is assigned and read only in the column
                                                                    ' branch ending in "/>>".
                                                                    Dim BaseXMinMax As Double
                                                                    ' When nothing was returned but the helper still
                                                                    ' holds points, MoveVector stays zero and the box
                                                                    ' rewrite treats this box like a first one.
                                                                    If Not GeomColl Is Nothing AndAlso GeomColl.Count > 0 Then
                                                                        ' With no previous box this is the first drawn
                                                                        ' sub-object, and it stays where the routine put it.
                                                                        If Not BaseSplitGeom Is Nothing Then
                                                                            ' Of the two marker names, only
                                                                            ' "<<SubObjectAnnotations/>>" ends in "/>>".
                                                                            ' "<<SubObjectAnnotations>>" ends in "s>>" and takes
                                                                            ' the vertical branch.
                                                                            If Right(curOOCDrawFuncPropsA.BlockName, 3) = "/>>" Then

                                                                                ' BaseXMinMax is the width of the first new box.
                                                                                ' Example: previous box X 100, base X 90, VertSpace
                                                                                ' 0.75 and width 8 give a shift of 100 − 90 + 1.5 +
                                                                                ' 4 = 15.5.
                                                                                BaseXMinMax = BaseSplitGeomHelp(1).X - BaseSplitGeomHelp(0).X

                                                                                ' The shift in X is the previous box's right edge
                                                                                ' minus the base X, plus two gaps, plus half the new
                                                                                ' box's width.
                                                                                MoveVector = New Vector3d(BaseSplitGeom(1).X - BaseSplitGeomBase.X + 2 * VertSpace + BaseXMinMax / 2,
                                                                                                          0,
                                                                                                          0)
                                                                                ' One "/" text is made per drawn item, read from the
                                                                                ' point pair iii*2 and iii*2+1, so the helper must
                                                                                ' hold two points per item in GeomColl. Collection
                                                                                ' items are 1-based, hence iii + 1.
                                                                                For iii As Integer = 0 To GeomColl.Count - 1

                                                                                    ' The slash is built in memory and becomes part of
                                                                                    ' the drawing only when it is appended to model
                                                                                    ' space and registered with the transaction.
                                                                                    Dim ARText As New DBText
                                                                                    ' The slash takes the layer of the annotation entity
                                                                                    ' it separates, so both appear or disappear together
                                                                                    ' with that layer.
                                                                                    ARText.LayerId = CType(GeomColl.Item(iii + 1), OOCAcad.OOCGeomInfo).AcadEnt.LayerId
                                                                                    ARText.TextString = "/"
                                                                                    ' Every slash of this sub-object uses the height of
                                                                                    ' the first box pair, even when several items are
                                                                                    ' drawn.
                                                                                    ARText.Height = BaseSplitGeomHelp(1).Y - BaseSplitGeomHelp(0).Y
                                                                                    ' With middle and vertical-middle alignment, AutoCAD
                                                                                    ' positions the text by its AlignmentPoint, which is
                                                                                    ' set next.
                                                                                    ARText.HorizontalMode = TextHorizontalMode.TextMid
                                                                                    ARText.VerticalMode = TextVerticalMode.TextVerticalMid

                                                                                    ' The slash sits vertically centred on its box and
                                                                                    ' VertSpace left of it, with the X shift already
                                                                                    ' applied. It goes into objColl directly and is not
                                                                                    ' moved again by the loop at 856.
                                                                                    ARText.AlignmentPoint = New Point3d(BaseSplitGeomHelp(iii * 2 + 0).X - VertSpace + MoveVector.X,
                                                                                                                        (BaseSplitGeomHelp(iii * 2 + 1).Y + BaseSplitGeomHelp(iii * 2 + 0).Y) / 2,
                                                                                                                        0)
                                                                                    ' The clone carries the item's tagging data while
                                                                                    ' pointing to the new text entity.
                                                                                    Dim ooCGeomInfoSlash As OOCAcad.OOCGeomInfo = CType(GeomColl.Item(iii + 1), OOCAcad.OOCGeomInfo).Clone
                                                                                    ' Only AcadEnt is replaced on the clone. The
                                                                                    ' original item keeps its own entity and is added to
                                                                                    ' objColl separately.
                                                                                    ooCGeomInfoSlash.AcadEnt = ARText
                                                                                    ' Model space is opened for write through the
                                                                                    ' document database on each pass and receives the
                                                                                    ' new text.
                                                                                    TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite).AppendEntity(ARText)
                                                                                    ' Registering the text with TrAct ties it to the
                                                                                    ' caller's transaction, so it is committed or
                                                                                    ' discarded with the other entities.
                                                                                    TrAct.AddNewlyCreatedDBObject(ARText, True)
                                                                                    ' Slashes go into objColl before this sub-object's
                                                                                    ' annotations, which are added by the loop that
                                                                                    ' follows.
                                                                                    objColl.Add(ooCGeomInfoSlash)
                                                                                Next
                                                                            Else
                                                                                ' Example: previous box first point Y 50, base Y 60,
                                                                                ' HorzSpace 0.375 and height 4 give a shift of 50 −
                                                                                ' 60 − 0.375 − 2 = −12.375.
                                                                                Dim BaseYMinMax As Double = BaseSplitGeomHelp(1).Y - BaseSplitGeomHelp(0).Y
                                                                                ' horizontale Splits
                                                                                MoveVector = New Vector3d(0,
                                                                                                          BaseSplitGeom(0).Y - BaseSplitGeomBase.Y - HorzSpace - BaseYMinMax / 2,
                                                                                                          0)
                                                                            End If
                                                                        Else
                                                                            ' The first drawn sub-object keeps a zero vector.
                                                                            ' Its entities stay in place, and the box rewrite
                                                                            ' recentres its box to set the base point.
                                                                            MoveVector = New Vector3d(0, 0, 0)
                                                                        End If
                                                                        ' Every returned item is added to objColl whether it
                                                                        ' was moved or not.
                                                                        For Each anno As OOCAcad.OOCGeomInfo In GeomColl
                                                                            ' A zero vector leaves the entities untouched, which
                                                                            ' is always the case for the first drawn sub-object.
                                                                            If MoveVector.Length > 0 Then
                                                                                ' The entity type is compared by its full type name.
                                                                                ' Only exact BlockReference entities take the block
                                                                                ' branch, and derived types fall to Case Else.
                                                                                Select Case anno.AcadEnt.GetType.ToString
                                                                                    ' Block references are moved through BlockRefMove to
                                                                                    ' the shifted position, keeping their Z. Other
                                                                                    ' entities get a plain displacement.
                                                                                    Case GetType(BlockReference).ToString
                                                                                        ' The cast is safe because the type-name comparison
                                                                                        ' just matched BlockReference.
                                                                                        Dim blockRef As BlockReference = CType(anno.AcadEnt, BlockReference)
                                                                                        ' Example: a block at (10, 20, 5) with shift (15.5,
                                                                                        ' 0, 0) is moved to (25.5, 20, 5).
                                                                                        TORTERIOAcTools.BlockRefMove(TrAct, blockRef, New Point3d(blockRef.Position.X + MoveVector.X, blockRef.Position.Y + MoveVector.Y, blockRef.Position.Z))
                                                                                    Case Else
                                                                                        ' Matrix3d.Displacement moves the entity by the
                                                                                        ' vector without rotation or scaling.
                                                                                        anno.AcadEnt.TransformBy(Matrix3d.Displacement(MoveVector))
                                                                                End Select
                                                                            End If
                                                                            ' The item is added after any move, so the result
                                                                            ' refers to the entity at its final position.
                                                                            objColl.Add(anno)
                                                                        Next
                                                                    End If
                                                                    ' The box is rewritten into the layout frame for the
                                                                    ' next sub-object. With a shift, each pair's first
                                                                    ' point gets Y = base Y + shift Y − half height, and
                                                                    ' the second point gets X = base X + shift X + half
                                                                    ' width.
                                                                    If BaseSplitGeomHelp.Count > 0 Then
                                                                        ' Step 2 visits the pairs (0,1), (2,3) and so on,
                                                                        ' one pair per drawn item.
                                                                        For iiii As Integer = 0 To BaseSplitGeomHelp.Count - 1 Step 2
                                                                            If MoveVector.Length > 0 Then
                                                                                ' Only the pair's first Y changes, and its X is
                                                                                ' kept. Example: base Y 60, shift Y −12.375 and
                                                                                ' height 4 give 60 − 12.375 − 2 = 45.625.
                                                                                BaseSplitGeomHelp(iiii + 0) = New Point2d(BaseSplitGeomHelp(iiii).X, BaseSplitGeomBase.Y + MoveVector.Y - (BaseSplitGeomHelp(iiii + 1).Y - BaseSplitGeomHelp(iiii + 0).Y) / 2)
                                                                                ' Only the pair's second X changes. Example: base X
                                                                                ' 90, shift X 15.5 and width 8 give 90 + 15.5 + 4 =
                                                                                ' 109.5.
                                                                                BaseSplitGeomHelp(iiii + 1) = New Point2d(BaseSplitGeomBase.X + MoveVector.X + (BaseSplitGeomHelp(iiii + 1).X - BaseSplitGeomHelp(iiii + 0).X) / 2, BaseSplitGeomHelp(iiii + 1).Y)
                                                                            Else
                                                                                ' Without a shift, which is the first drawn
                                                                                ' sub-object, only the first pair is used. The box
                                                                                ' moves left by half its width and its centre
                                                                                ' becomes the base point; for example, X 10 to 18
                                                                                ' becomes 6 to 14 with base X 10.
                                                                                Dim p0 As New Point2d(BaseSplitGeomHelp(0).X - (BaseSplitGeomHelp(1).X - BaseSplitGeomHelp(0).X) / 2, BaseSplitGeomHelp(0).Y)
                                                                                ' The first point's new value is kept in p0 until
                                                                                ' this line has read the original X of point 0.
                                                                                ' Writing point 0 first would change the width used
                                                                                ' here.
                                                                                BaseSplitGeomHelp(1) = New Point2d(BaseSplitGeomHelp(1).X - (BaseSplitGeomHelp(1).X - BaseSplitGeomHelp(0).X) / 2, BaseSplitGeomHelp(1).Y)
                                                                                ' Point 0 is written only after point 1 has been
                                                                                ' computed from the original coordinates.
                                                                                BaseSplitGeomHelp(0) = p0
                                                                                ' The base point becomes the centre of the recentred
                                                                                ' box. Later shifts measure the previous box's edges
                                                                                ' from this point.
                                                                                BaseSplitGeomBase = New Point3d((BaseSplitGeomHelp(0).X + BaseSplitGeomHelp(1).X) / 2, (BaseSplitGeomHelp(0).Y + BaseSplitGeomHelp(1).Y) / 2, 0)
                                                                            End If
                                                                        Next
                                                                        ' An empty helper keeps the previous box, so the
                                                                        ' next sub-object is still placed relative to the
                                                                        ' last one drawn.
                                                                        BaseSplitGeom = BaseSplitGeomHelp
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                    ' The reset also runs when prepareAnnotations
                                                    ' returns False, so a failed preparation does not
                                                    ' leave the flag set for later calls.
                                                    getAnnoByPolygon_whenNotGisControlled = False
                                                End If
                                            Else
                                                'Single Annotation
                                                Dim AnnoColl As Collection = Nothing
                                                ' For any other block name, the annotation is
                                                ' prepared for the geometry itself.
                                                If prepareAnnotations(KernelConnDoc, TrAct, curGeomInfo, KernelGeomObj, curOOCDrawFuncPropsA, AnnoColl, OOCDispRepInfo.DrawScale) = True Then
                                                    ' A single annotation has no sub-object and no
                                                    ' previous box, so nothing is shifted.
                                                    objColl = OOCDrawObjectSingle_AnnotationBlock(KernelConnDoc, TrAct, KernelGeomObj, AnnoColl, curOOCDrawFuncPropsA, OOCDispRepInfo, Nothing, Nothing, False)
                                                End If
                                            End If

                                        ' In this case the error type is the second argument of
                                        ' MessageAdd2. In the other unsupported cases it is the
                                        ' third, after Nothing.
                                        Case CStr("VerkehrLine").ToUpper

                                            ' These draw functions are known but not drawn here;
                                            ' they are reported as silent errors.
                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", ERRTYP_SILENTERROR)

                                        ' Like VerkehrLine, this draw function produces no
                                        ' entities. Both result collections stay empty, so nothing
                                        ' is added for it.
                                        Case CStr("VerkehrLabel").ToUpper

                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, ERRTYP_SILENTERROR)

                                        Case CStr("VerkehrPoly").ToUpper

                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, ERRTYP_SILENTERROR)

                                        ' SetText is handled the same way as the traffic draw
                                        ' functions: a silent error message and no drawing.
                                        Case CStr("SetText").ToUpper

                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, ERRTYP_SILENTERROR)

                                        ' The Sig_ draw functions are reported silently and draw
                                        ' nothing.
                                        Case CStr("Sig_Boeschung").ToUpper

                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, ERRTYP_SILENTERROR)

                                        Case CStr("Sig_Mauer").ToUpper

                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, ERRTYP_SILENTERROR)

                                        Case CStr("Sig_Zaun").ToUpper

                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported", Nothing, ERRTYP_SILENTERROR)

                                        ' Unlike the silent cases, these messages carry no error
                                        ' type argument.
                                        Case CStr("Offset").ToUpper
                                            ' Draw functions reported as removed, and unknown
                                            ' names at 939, are reported as normal messages and
                                            ' draw nothing.
                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")

                                        Case CStr("PlineInside").ToUpper
                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")

                                        Case CStr("PlineOutside").ToUpper
                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")

                                        Case CStr("OutlineSingle").ToUpper
                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported (removed)")

                                        ' Case Else catches every name without a case of its own,
                                        ' including an empty name.
                                        Case Else

                                            ' The name is quoted in its configured letter case,
                                            ' not upper-cased, so it can be found in the
                                            ' configuration as written.
                                            MessageAdd2("DrawFunction '" & CType(curDrawFunc.OOCDefDrawFunc, TORTERIOTypeDesc)("Name").ToString & "' not supported (unknown)")

                                    End Select

                                    ' OOC Dispay Info übertragen

                                    If myOOCGeomInfoColl.Count > 0 Then
                                        ' Results are collected only when a geometry info exists
                                        ' for the kernel object. Without one, entities are still
                                        ' created but are not returned.
                                        If curGeomInfo Is Nothing = False Then
                                            ' Each item from a drawing routine is tagged with this
                                            ' draw function before it is added to the result.
                                            For Each geomInfoItem As OOCGeomInfo In myOOCGeomInfoColl
                                                ' The representation ID is the one used for the
                                                ' create filter and for the getDispRepInfo lookup.
                                                geomInfoItem.OOCDispRepID = curDrawFunc.OOCDispRep.ID
                                                ' Storing the draw-function ID lets each entity be
                                                ' traced back to the draw function that produced it.
                                                geomInfoItem.OOCDispRepDrawFuncID = curDrawFunc.ID
                                                ' Only these items get the neighbour-depending flag.
                                                ' Items from objColl at 960 get the representation
                                                ' and draw-function IDs only.
                                                geomInfoItem.OOCDispRepIsNeighbourDepending = curDrawFunc.isNeighbourDepending
                                                ' This runs after the IDs and the flag are assigned
                                                ' and within the caller's transaction TrAct.
                                                geomInfoItem.setOOCGeomInfo_OOCInfoAll(TrAct)

                                                ' Items are appended in the order the routine
                                                ' returned them, after those of earlier draw
                                                ' functions.
                                                colOOCGeomInfo.Add(geomInfoItem)

                                            Next

                                        End If

                                    End If
                                    ' objColl may have been replaced by an annotation routine's
                                    ' return value, hence the Nothing check.
                                    If Not objColl Is Nothing AndAlso objColl.Count > 0 Then
                                        ' As for the other collection, annotation items are only
                                        ' returned when geometry info exists for the kernel
                                        ' object.
                                        If curGeomInfo Is Nothing = False Then
                                            ' These items include the slash texts added in the
                                            ' sub-object pass.
                                            For Each geomInfoItem As OOCGeomInfo In objColl
                                                geomInfoItem.OOCDispRepID = curDrawFunc.OOCDispRep.ID
                                                geomInfoItem.OOCDispRepDrawFuncID = curDrawFunc.ID
                                                ' The same update call is made as for the other
                                                ' items, after the two IDs are assigned.
                                                geomInfoItem.setOOCGeomInfo_OOCInfoAll(TrAct)

                                                ' Annotation items follow the other items of the
                                                ' same draw function in the result.
                                                colOOCGeomInfo.Add(geomInfoItem)

                                            Next

                                        End If

                                    End If
                                    '  Memory-Releas
                                    myOOCGeomInfoColl = Nothing
                                    ' Dropping the references does not remove anything from the
                                    ' drawing. The entities stay in the transaction, and the
                                    ' tagged items stay reachable through colOOCGeomInfo.
                                    objColl = Nothing

                                End If

                            End If

                        End If

                    End If

                End If

            Next

        Else

            ' This is reached only when the object exists but has no draw-function collection, and
            ' the result stays empty.
            MessageAdd2("No DrawingFunctions for OOCObject '" & curOOCObject.Name & "'", Err)

        End If

        ' The result holds the items of every draw function that drew this geometry, in
        ' draw-function order. It is empty when no draw function drew anything.
        Return colOOCGeomInfo

        On Error GoTo 0

    End Function

End Class
