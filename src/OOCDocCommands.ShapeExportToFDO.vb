' Exports marked drawing objects into an FDO data store. The command collects export options, the
' marked node IDs and optional manual attribute inputs, then loads the FDO structure as a DataSet.
' It locks the drawing, fills the DataSet through prepareEntsForExportToFDO and writes it with
' writeEntsToFDO. exportToISHSHP_Attributes fills one destination DataRow from the draw function's
' attribute expressions. It first substitutes geometry-derived placeholders into each expression,
' then evaluates the rest as a formula and stores it according to the column's data type.
Imports Autodesk.AutoCAD.ApplicationServices
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Imports TORTERIO.OOC.OOCKernel.OOCGeom

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString

Imports Acad = Autodesk.AutoCAD.DatabaseServices

Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Each expression in ShpOut_AttributesEval has the form "COLUMN,...:formula", with expressions
    ''' separated by "|||". Placeholders are replaced in a fixed order: manual input, area, length,
    ''' rotation, sub-object annotations, sub-object info, then absolute position. The remaining
    ''' formula is evaluated against Geom.Attributes and written to DestRow only if the column
    ''' exists. Errors inside the area format or a single column write are logged and the loop goes
    ''' on. Any other exception ends the loop and returns False.
    ''' </summary>
    Private Shared Function exportToISHSHP_Attributes(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                     ByRef Geom As OOCKernel.OOCGeom.OOCGeomBase,
                                                     ByVal GeomIsAnnotation As Boolean,
                                                     ByRef TrAct As Acad.Transaction,
                                                     ByRef DestRow As DataRow,
                                                     ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject,
                                                     ByRef DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc,
                                                     ByRef ManualInputs As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean

        Dim success As Boolean = True

        Try

            ' The kernel application is fetched once here and used only for the final formula
            ' evaluation of each expression.
            Dim oKernelApp As OOCKernel.Application = KernelConnDoc.OOCKernel

            'Attribute
            If DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval IsNot Nothing AndAlso DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval.Length > 0 Then

                ' VB Split with a string delimiter splits on the whole "|||" sequence, so single
                ' pipes inside a formula are kept.
                Dim attribs() As String = Split(DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                If attribs IsNot Nothing AndAlso attribs.GetUpperBound(0) >= 0 Then

                    For Each Attrib As String In attribs

                        'ManualInput?
                        If Attrib.Contains("<<OOCManualInput") Then
                            Dim manInputstr As String = ""
                            ' The lookup key is the text before the first comma, which is the
                            ' column part of the expression. A missing manual value still replaces
                            ' the placeholder, but with an empty string.
                            If ManualInputs(TORTERIO_StringPart(Attrib, 0, ",")) IsNot Nothing Then
                                manInputstr = ManualInputs(TORTERIO_StringPart(Attrib, 0, ",")).ToString
                            End If
                            Attrib = TORTERIO_StringReplace(Attrib, "<<OOCManualInput>>", manInputstr)
                        End If

                        'Sonderbehandlung: Area und Length für Polys möglich
                        If Attrib.Contains("<<OOCEntArea") AndAlso TypeOf (Geom) Is OOCKernel.OOCGeom.OOCGeomPoly Then
                            Dim OOCArea As Double = 0.0
                            OOCArea = CType(Geom, OOCKernel.OOCGeom.OOCGeomPoly).AreaNetto
                            If Attrib.Contains("<<OOCEntArea>>") Then
                                ' Numbers are written with ToString under the current culture, so
                                ' every comma is turned into a point. The formula evaluator and
                                ' the data columns therefore always see a decimal point.
                                Attrib = Attrib.Replace("<<OOCEntArea>>", OOCArea.ToString.Replace(",", "."))
                            ElseIf Attrib.Contains("<<OOCEntArea;") Then
                                ' For "<<OOCEntArea;0.00>>" the format string is "0.00", and the
                                ' whole token, format included, is replaced by the formatted net
                                ' area.
                                Dim formatstr As String = TORTERIO_StringPart2(Attrib, 0, "<<OOCEntArea;", ">>")
                                Try
                                    Dim sOut As String = Format(OOCArea, formatstr)
                                    Attrib = Attrib.Replace("<<OOCEntArea;" & formatstr & ">>", sOut.Replace(",", "."))
                                Catch ex As Exception
                                    ' On a bad format string the token stays in the expression
                                    ' unchanged and only a message is logged.
                                    MessageAdd2("Error within <<EntArea>> formula: " & Attrib, ex)
                                End Try
                            End If
                        End If
                        ' Length is only resolved for arc geometry, using its 2D length. For any
                        ' other geometry the token remains in the text.
                        If Attrib.Contains("<<OOCEntLength>>") AndAlso TypeOf (Geom) Is OOCKernel.OOCGeom.OOCGeomArc Then
                            Dim OOCLength As Double = 0.0
                            OOCLength = CType(Geom, OOCKernel.OOCGeom.OOCGeomArc).Length2D
                            Attrib = Attrib.Replace("<<OOCEntLength>>", OOCLength.ToString.Replace(",", "."))
                        End If

                        'Drehwinkel der Annotation ermitteln.
                        If Attrib.Contains("<<OOCEntRot>>") Then
                            Dim OOCRot As Double = 0.0
                            'Drehwinkel aus Annotation übernehmen
                            If TypeOf (Geom) Is OOCKernel.OOCGeom.OOCGeomNode Then
                                ' For nodes, a stored AnnoRotRad from the row is converted from
                                ' radians to degrees. Without one, the rotation of the first
                                ' vertex is used as stored.
                                If Not IsDBNull(DestRow.Item("AnnoRotRad")) Then
                                    OOCRot = CDbl(DestRow.Item("AnnoRotRad")) * 180 / Math.PI
                                Else
                                    ' Rotation aus Node nehmen - hier nur Vertex0
                                    OOCRot = CType(Geom.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                End If
                            ElseIf GeomIsAnnotation Then
                                If Not IsDBNull(DestRow.Item("AnnoRotRad")) Then
                                    ' For annotation geometry the row value is taken without the
                                    ' degree conversion applied to nodes above. A null value gives
                                    ' 0.
                                    OOCRot = CDbl(DestRow.Item("AnnoRotRad"))
                                Else
                                    OOCRot = 0.0
                                End If
                            Else
                                'Aus LabelAnnotation übernehmen
                                If TypeOf (Geom) Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                    Dim oPoly As OOCGeomPoly = CType(Geom, OOCGeomPoly)
                                    If oPoly.LabelObjects IsNot Nothing AndAlso oPoly.LabelObjects.Count > 0 Then
                                        ' Polygons take the rotation of their first label object,
                                        ' which is cast to an annotation. Geometry that is neither
                                        ' node, annotation nor polygon keeps 0.
                                        Dim oAnno As OOCKernel.OOCGeom.OOCGeomAnnotation = CType(oPoly.LabelObjects(0), OOCKernel.OOCGeom.OOCGeomAnnotation)
                                        OOCRot = CType(oAnno.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                    Else
                                        OOCRot = 0.0
                                    End If
                                End If
                            End If

                            Attrib = Attrib.Replace("<<OOCEntRot>>", OOCRot.ToString.Replace(",", "."))
                        ElseIf Attrib.Contains("<<OOCEntRot") AndAlso TypeOf (Geom) Is OOCKernel.OOCGeom.OOCGeomPoly Then
                            Dim OOCRot As Double = 0.0

                            'Get formatstr to possibly locate Node
                            Dim formatstr = TORTERIO_StringPart2(Attrib, 0, "<<OOCEntRot;", ">>")
                            ' The text after "<<OOCEntRot;" is read with Val as an object number.
                            ' For "<<OOCEntRot;5>>" that gives 5, while non-numeric text gives 0
                            ' and so a rotation of 0.
                            Dim AnnoObjectNr As Integer = CInt(Microsoft.VisualBasic.Val(formatstr))
                            If AnnoObjectNr > 0 Then

                                ' Only the first point found inside the polygon is used, and only
                                ' if it is a node. Otherwise the rotation stays 0, but the token
                                ' is still replaced.
                                Dim snodes As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetPointsInPolygon(CType(Geom, OOCKernel.OOCGeom.OOCGeomPoly), AnnoObjectNr)
                                If snodes IsNot Nothing AndAlso snodes.Count > 0 Then
                                    Dim foundGeom As OOCKernel.OOCGeom.OOCGeomBase = CType(snodes(0), OOCKernel.OOCGeom.OOCGeomBase)
                                    If TypeOf (foundGeom) Is OOCKernel.OOCGeom.OOCGeomNode Then
                                        OOCRot = CType(foundGeom.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                    End If
                                End If

                            End If

                            ' The token is rebuilt from the same format text, so the exact
                            ' "<<OOCEntRot;…>>" occurrence is replaced.
                            Attrib = Attrib.Replace("<<OOCEntRot;" & formatstr & ">>", OOCRot.ToString.Replace(",", "."))
                        End If

                        If Attrib.Contains("<<SubObjectAnnotations") Then

                            ' At least two semicolons are required because parts(1) and parts(2)
                            ' are both read. With fewer, the expression is only logged and left as
                            ' is.
                            If TORTERIO_CharCount(Attrib, ";") >= 2 Then
                                Dim parts() As String = Split(Attrib, ";")
                                Dim sdName As String = parts(2)
                                Dim compressEmptyFirst As Boolean = False
                                ' The trailing apostrophe check runs before the ">>" check, so the
                                ' quote must follow the closing brackets. For
                                ' "COL:'<<SubObjectAnnotations;A;B>>'", parts(2) "B>>'" becomes
                                ' "B>>" and then "B", and compressEmptyFirst is set.
                                If sdName.EndsWith("'") Then
                                    sdName = Left(sdName, sdName.Length - 1)
                                    compressEmptyFirst = True
                                End If
                                If sdName.EndsWith(">>") Then
                                    sdName = Left(sdName, sdName.Length - 2)
                                End If
                                ' Only the part of the name before a comma is passed on. Any
                                ' further comma-separated options are dropped here.
                                If sdName.Contains(",") Then sdName = Split(sdName, ",")(0)

                                ' The row's OOCExternalID is turned into a hex handle string to
                                ' find the drawing object, whose geometry info is then queried for
                                ' sub-objects.
                                Dim subObjAnnotation As String = getSubObjectsInfo(KernelConnDoc, KernelConnDoc.pOOCConfigData.OOCObjectColl, DrawFunc.OOCDispRep, OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(DestRow.Item("OOCExternalID"))), TrAct), parts(1), sdName, 0.0)
                                If subObjAnnotation IsNot Nothing AndAlso subObjAnnotation.Length > 0 Then
                                    ' parts(0) still holds the column prefix, such as
                                    ' "COL:'<<SubObjectAnnotations". Resetting it rebuilds just
                                    ' the token, for example "'<<SubObjectAnnotations;A;B>>'", so
                                    ' the surrounding quotes are replaced too. An empty result
                                    ' leaves the token untouched.
                                    parts(0) = "<<SubObjectAnnotations"
                                    If compressEmptyFirst Then parts(0) = "'" & parts(0)
                                    Dim OriginalStr As String = Join(parts, ";")
                                    Attrib = Attrib.Replace(OriginalStr, subObjAnnotation)
                                End If
                            Else
                                TORTERIOMessaging.MessageAdd2("Fehler in Syntax von 'SubObjectAnnotations' ('" & Attrib & "')")
                            End If
                        End If

                        If Attrib.Contains("<<SubObjectInfoEval;") Then
                            If TORTERIO_CharCount(Attrib, ";") >= 2 Then
                                Dim parts() As String = Split(Attrib, ";")
                                ' The token's third part, with its ">>" removed, is passed as the
                                ' last argument. Unlike SubObjectAnnotations, there is no
                                ' apostrophe handling.
                                Dim SubObjectAttribsStr As String = getSubObjectExportEvalStr(KernelConnDoc, OOCObject,
                                        OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(DestRow.Item("OOCExternalID"))), TrAct),
                                            DrawFunc.OOCDispRep.ID, parts(1), parts(2).Replace(">>", ""))
                                ' The rebuilt token is replaced even when the returned string is
                                ' empty, so the placeholder always disappears.
                                parts(0) = "<<SubObjectInfoEval"
                                Dim OriginalStr As String = Join(parts, ";")

                                Attrib = Attrib.Replace(OriginalStr, SubObjectAttribsStr)
                            Else
                                TORTERIOMessaging.MessageAdd2("Fehler in Syntax von 'SubObjectInfoEval' ('" & Attrib & "')")
                            End If
                        End If

                        'PntAbsX|PntAbsY
                        If Attrib.Contains("<<OOCPntAbsX>>") Then
                            ' A DBNull in AnnoPosX or AnnoPosY makes CDbl throw. That reaches the
                            ' outer handler, ends the remaining expressions and makes the function
                            ' return False.
                            Attrib = Attrib.Replace("<<OOCPntAbsX>>", CDbl(DestRow.Item("AnnoPosX")).ToString.Replace(",", "."))
                        End If

                        If Attrib.Contains("<<OOCPntAbsY>>") Then
                            Attrib = Attrib.Replace("<<OOCPntAbsY>>", CDbl(DestRow.Item("AnnoPosY")).ToString.Replace(",", "."))
                        End If

                        ' ColName is upper-cased before the column lookup. An expression without a
                        ' matching column is silently skipped after all the substitutions above.
                        Dim LinkStr As String = TORTERIO_StringPart(Attrib, 0, ":")
                        Dim ColName As String = TORTERIO_StringPart(LinkStr, 0, ",").ToUpper

                        'Get Value
                        If DestRow.Table.Columns.Contains(ColName) Then

                            ' Mid is 1-based, so starting at LinkStr.Length + 2 skips the column
                            ' part and the colon. For "NAME:abc", LinkStr is "NAME" with length 4,
                            ' and the formula starts at position 6: "abc".
                            Dim FormulaStr As String = Mid(Attrib, LinkStr.Length + 2)

                            'Den Wert berechnen und in Row übertragen
                            Dim newValue As String = oKernelApp.OOCFormulaEvalJS(FormulaStr, Geom.Attributes, Nothing, 0.0)
                            Try
                                Select Case DestRow.Table.Columns(ColName).DataType.Name
                                    Case GetType(Boolean).Name
                                        MessageAdd2("Nicht umgesetzter Datentyp <Boolean> '" & DestRow.Table.Columns(ColName).DataType.Name & "'")
                                    Case GetType(Byte).Name
                                        ' For Byte, Single and the integer types, a value that
                                        ' evaluates to 0 is not written, so the column keeps its
                                        ' existing value. Text that Val cannot read counts as 0.
                                        Dim DBval As Byte = CByte(Val(newValue.Replace(",", ".")))
                                        If Not DBval = 0 Then DestRow.Item(ColName) = DBval
                                    Case GetType(Date).Name
                                        MessageAdd2("Nicht umgesetzter Datentyp <DateTime> '" & DestRow.Table.Columns(ColName).DataType.Name & "'")
                                    Case GetType(Single).Name
                                        Dim DBval As Single = CSng(Val(newValue.Replace(",", ".")))
                                        If Not DBval = 0 Then DestRow.Item(ColName) = DBval
                                    Case GetType(Double).Name
                                        Dim DBval As Double = Val(newValue.Replace(",", "."))
                                        ' Doubles are written when non-zero or when the result is
                                        ' exactly "0". A result of "0.0" also evaluates to 0 but
                                        ' is not written.
                                        If DBval <> 0 OrElse newValue = "0" Then DestRow.Item(ColName) = DBval
                                    Case GetType(Int16).Name
                                        Dim DBval As Int16 = CShort(Val(newValue.Replace(",", ".")))
                                        If Not DBval = 0 Then DestRow.Item(ColName) = DBval
                                    Case GetType(Int32).Name
                                        Dim DBval As Int32 = CInt(Val(newValue.Replace(",", ".")))
                                        If Not DBval = 0 Then DestRow.Item(ColName) = DBval
                                    Case GetType(Int64).Name
                                        Dim DBval As Int64 = CLng(Val(newValue.Replace(",", ".")))
                                        If Not DBval = 0 Then DestRow.Item(ColName) = DBval
                                    Case GetType(String).Name

                                        Dim DBVal As String = newValue

                                        ' "\n" here is the literal two-character text, not a line
                                        ' break. Repeated pairs are collapsed until none remain.
                                        While DBVal.IndexOf("\n\n") >= 0
                                            DBVal = DBVal.Replace("\n\n", "\n")
                                        End While

                                        DBVal = DBVal.Trim

                                        If DBVal.EndsWith("\n") Then  'Ende abschneiden, da meist von svg kommend
                                            ' Removing two characters strips exactly one trailing
                                            ' literal "\n". For example, "A\nB\n" becomes "A\nB".
                                            DBVal = Left(DBVal, DBVal.Length - 2)
                                        End If

                                        If DBVal = "\n" Then DBVal = ""

                                        ' Text that is empty after cleanup is never written, so
                                        ' existing column content is kept.
                                        If DBVal.Trim.Length > 0 Then
                                            DestRow.Item(ColName) = DBVal
                                        End If

                                    ' Entity and Object columns are matched only so that they skip
                                    ' the unknown-type warning below, and nothing is written to
                                    ' them.
                                    Case GetType(Autodesk.AutoCAD.DatabaseServices.Entity).Name
                                    Case GetType(Object).Name
                                    Case Else
                                        MessageAdd2("Nicht definierter Datentyp '" & DestRow.Table.Columns(ColName).DataType.Name & "'", MsgTypes.W)
                                End Select
                            Catch ex As Exception
                                MessageAdd2("Fehler bei Daten/Datentyp '" & DestRow.Table.Columns(ColName).DataType.Name & "' und Wert:'" & newValue & "'", ex)
                            End Try

                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            MessageAdd2("Fehler beim Speichern von Attributen in den SHP-Record.", ex)
            success = False
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Each stage runs only while success is still True, so the first failure skips everything
    ''' after it. A failure is then reported once at the command line.
    ''' </summary>
    Public Shared Sub OOCExchange_ShapeExportToFDO()

        Dim success As Boolean = True

        'Kontrollen
        Dim oAcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim DocLock As DocumentLock = Nothing

        Dim KernelConnDoc As OOCAcad.OOCKernelConnDoc = Nothing
        Dim OOCDispRep As OOCConfig.OOCConfigData.OOCDispRep = Nothing
        Dim Discretize As Boolean = False
        Dim Structurize As Boolean = True

        Dim gds As DataSet = Nothing
        Dim layerOption As Integer = 0
        Dim NodeIDColl As Collection = Nothing

        'Current AcadDoc
        If success Then
            oAcDoc = TORTERIOAcConn.AcadDocument_Current
            success = Not (oAcDoc Is Nothing)
            If Not success Then MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)")
        End If

        If success Then
            KernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            success = Not (KernelConnDoc Is Nothing)
            If Not success Then MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)")
        End If


        Dim manualInputDefs As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc = Nothing


        If success Then
            Dim filtervalueStr As String = ""
            Dim structurizeFilterStr As Boolean = False

            ' The options dialog fills OOCDispRep, Discretize, Structurize, layerOption and
            ' NodeIDColl through ByRef arguments. The filter values it returns are not used
            ' further here.
            success = ExChangeMain.ShpExportgetOptions(oAcDoc, KernelConnDoc.pOOCConfigData.OOCDispRepColl, False, OOCDispRep, filtervalueStr, structurizeFilterStr, Discretize, Structurize, layerOption, NodeIDColl)

            If success Then
                ' An empty or missing node collection ends the command before any dialog or
                ' database work happens.
                success = (NodeIDColl IsNot Nothing AndAlso NodeIDColl.Count > 0)
                If Not success Then TORTERIOMessaging.MessageAdd2("Kein Shape-Daten zum Export markiert")
            End If

            If success Then
                'Manuelle Eingaben als Attribut
                success = ExChangeMain.getManualInputAttributDefinitions(KernelConnDoc.pOOCConfigData.OOCObjectColl, OOCDispRep, manualInputDefs)
                ' The attribute dialog is shown only when the display representation defines
                ' manual inputs. Closing it without OK sets success to False and cancels the
                ' export.
                If success AndAlso manualInputDefs IsNot Nothing Then
                    Dim dlg As New F_OOCAttributes
                    dlg.setLocation(acadApp.MainWindow)
                    dlg.ManualAttributes = manualInputDefs
                    dlg.ShowAsFilter = 0
                    dlg.ShowDialog()
                    manualInputDefs = dlg.ManualAttributes
                    success = dlg.ButtonPressed_OK
                End If
            End If
        End If

        'Load GeoDatabase as DataSet
        If success Then
            ' The DataSet must contain at least one table. Otherwise the drawing is never locked
            ' or changed.
            gds = OOCFdoLink_internal.getFdoStructure_as_Dataset(oAcDoc, True, NodeIDColl)
            success = (gds IsNot Nothing AndAlso gds.Tables.Count > 0)
        End If

        If success Then
            ' The document lock is taken only after all dialogs have closed, and it is held across
            ' both preparing and writing.
            DocLock = oAcDoc.LockDocument()
            success = prepareEntsForExportToFDO(oAcDoc, KernelConnDoc, OOCDispRep, gds, Discretize, Structurize, layerOption, manualInputDefs)
        End If

        If success Then success = writeEntsToFDO(gds)

        ' The lock is released before the closing message and the focus change, whether the export
        ' succeeded or failed.
        If DocLock IsNot Nothing Then
            DocLock.Dispose()
            DocLock = Nothing
        End If

        ' Details of the failure are only in the message log; the command line gets just a pointer
        ' to it.
        If Not success Then TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei ShapeExport, siehe Log(TORTERIOMessages)", True, False, True)
        TORTERIOAcConn.AcSetFocus()

    End Sub

End Class
