' Turns attribute definitions of an OOC object into cAttributes instances, which are dynamic
' property sets for a property grid. The first two factories walk the object's attribute
' definitions, skip constants, and add one property per remaining definition. getAttfromGeomInfo
' fills values stored on a placed geometry and getAttfromOOCObject uses defaults;
' getAttfromGisAnno builds only a display-scale property. When sub-objects exist, a "SubObjAtts"
' property is added whose modal SubObjEditor reads the pOOCObject and pControl fields that the
' factories store on the instance.
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports System.ComponentModel.Design
Imports TORTERIO.OOC.OOCAcad
Imports Autodesk
Imports TORTERIO.OOC.UC_OOCAttributes.cAttributes
Imports TORTERIO.TORTERIOTools

Partial Public Class UC_OOCAttributes

    Partial Public Class cAttributes
        Inherits TORTERIOTypeDesc

        ''' <summary>
        ''' Source object for the sub-object editor; set only when the object has sub-objects,
        ''' otherwise it stays Nothing and the editor's dialog receives Nothing.
        ''' </summary>
        Friend pOOCObject As OOCConfig.OOCConfigData.OOCObject
        ''' <summary>
        ''' Control used as owner of the sub-object dialog; only getAttfromGeomInfo assigns it.
        ''' </summary>
        Friend pControl As UC_OOCAttributes
        ''' <summary>
        ''' Geometry the values were read from; assigned only by getAttfromGeomInfo and only in the
        ''' sub-object branch.
        ''' </summary>
        Friend pGeomInfo As OOCAcad.OOCGeomInfo

        ''' <summary>
        ''' Returns Nothing for a null object, an empty or missing attribute collection, or one
        ''' holding only constants and no sub-objects. The instance is created lazily on the first
        ''' property that is needed.
        ''' </summary>
        Public Shared Function getAttfromOOCObject(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject) As UC_OOCAttributes.cAttributes
            Dim myRet As UC_OOCAttributes.cAttributes = Nothing
            If Not OOCObject Is Nothing Then
                ' The collection getter is called with False each time it is used; the same
                ' argument is passed wherever the definitions are read in this file.
                If Not OOCObject.OOCAttributeColl(False) Is Nothing AndAlso OOCObject.OOCAttributeColl(False).Count > 0 Then
                    ' Any exception is swallowed, so the caller gets whatever properties were
                    ' added before the failure, or Nothing.
                    Try
                        For Each attDef As OOCConfig.OOCConfigData.OOCObjectAttribute In OOCObject.OOCAttributeColl(False)
                            If CBool(attDef.Item("IsConstant")) Then
                                'Kontanten werden nicht editiert oder abgespeichert
                            Else 'keine Kontakten
                                ' Values come only from the definition default here, since an
                                ' OOCObject carries no placed values.
                                Dim myVal = attDef.Item("ValDefault").ToString
                                If myRet Is Nothing Then myRet = New cAttributes
                                ' A non-empty ValList makes the property a pick list, split on
                                ' semicolons, so "A;B;C" yields three choices.
                                If attDef.Item("ValList").ToString.Length > 0 Then
                                    ' The type is resolved from the ValType name with
                                    ' Type.GetType, which gives Nothing for a name it cannot
                                    ' resolve. A literal backslash-n in the stored description
                                    ' becomes a real line break.
                                    myRet.AddProperty(Name:=attDef.Item("Name").ToString, DisplayName:=attDef.Item("Name").ToString,
                                        PropertyType:=System.Type.GetType(attDef.Item("ValType").ToString), Description:=attDef.Item("Description").ToString.Replace("\n", vbNewLine), Value:=myVal, Category:="Attributes", ItemList:=Split(attDef.Item("ValList").ToString, ";"))
                                Else
                                    myRet.AddProperty(Name:=attDef.Item("Name").ToString, DisplayName:=attDef.Item("Name").ToString,
                                        PropertyType:=System.Type.GetType(attDef.Item("ValType").ToString), Description:=attDef.Item("Description").ToString.Replace("\n", vbNewLine), Value:=myVal, Category:="Attributes")
                                End If
                            End If
                        Next
                        If Not OOCObject.OOCSubObjects Is Nothing AndAlso OOCObject.OOCSubObjects.Count > 0 Then
                            If myRet Is Nothing Then myRet = New cAttributes
                            ' Unlike getAttfromGeomInfo, no Value is passed for this property, and
                            ' pControl remains unset.
                            myRet.AddProperty(Name:="SubObjAtts", DisplayName:="Mehrfachebeneninformation",
                                                    PropertyType:=GetType(Collection), Description:="Objekte und Attributswerte der Zusammenstellung", Category:="Attributes", Editor:=New SubObjEditor)
                            myRet.pOOCObject = OOCObject
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return myRet
        End Function
        ''' <summary>
        ''' Gated on the geometry having stored attributes, but the definitions iterated come from
        ''' GeomInfo.OOCObject, not from the stored collection.
        ''' </summary>
        Public Shared Function getAttfromGeomInfo(ByRef GeomInfo As OOCAcad.OOCGeomInfo, CallingControl As UC_OOCAttributes) As UC_OOCAttributes.cAttributes
            Dim myRet As UC_OOCAttributes.cAttributes = Nothing
            If GeomInfo Is Nothing Then Return myRet
            ' With no stored attributes nothing is built, not even the scale property for point
            ' objects.
            If Not GeomInfo.OOCAttributes Is Nothing AndAlso GeomInfo.OOCAttributes.Count > 0 Then
                Try
                    For Each attDef As OOCConfig.OOCConfigData.OOCObjectAttribute In GeomInfo.OOCObject.OOCAttributeColl(False)
                        If CBool(attDef.Item("IsConstant")) Then
                            'Kontanten werden nicht editiert oder abgespeichert
                        Else 'keine Kontakten
                            Dim myVal As Object
                            ' Any failure in the lookup or the cast falls back to the definition
                            ' default, so one bad stored value does not stop the loop.
                            Try
                                ' Stored values are keyed as "TORTERIOKey_" plus the attribute
                                ' name, e.g. "TORTERIOKey_Height" for "Height".
                                If GeomInfo.OOCAttributes.Contains("TORTERIOKey_" & attDef.Item("Name").ToString) Then
                                    ' Only the Value of the stored TORTERIOAttribute is shown; the
                                    ' wrapper object itself is not kept.
                                    myVal = CType(GeomInfo.OOCAttributes.Item("TORTERIOKey_" & attDef.Item("Name").ToString), OOCKernel.TORTERIOAttribute).Value
                                Else
                                    myVal = attDef.Item("ValDefault").ToString
                                End If
                            Catch ex As Exception
                                myVal = attDef.Item("ValDefault").ToString
                            End Try

                            If myRet Is Nothing Then myRet = New cAttributes
                            If attDef.Item("ValList").ToString.Length > 0 Then
                                myRet.AddProperty(Name:=attDef.Item("Name").ToString, DisplayName:=attDef.Item("Name").ToString,
                                    PropertyType:=System.Type.GetType(attDef.Item("ValType").ToString), Description:=attDef.Item("Description").ToString.Replace("\n", vbNewLine), Value:=myVal, Category:="Attributes", ItemList:=Split(attDef.Item("ValList").ToString, ";"))
                            Else
                                myRet.AddProperty(Name:=attDef.Item("Name").ToString, DisplayName:=attDef.Item("Name").ToString,
                                    PropertyType:=System.Type.GetType(attDef.Item("ValType").ToString), Description:=attDef.Item("Description").ToString.Replace("\n", vbNewLine), Value:=myVal, Category:="Attributes")
                            End If
                        End If
                    Next
                    ' Here the sub-object collection is passed as the property value, and the
                    ' geometry and its object are both kept for the editor.
                    If Not GeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso GeomInfo.OOCObject.OOCSubObjects.Count > 0 Then
                        If myRet Is Nothing Then myRet = New cAttributes
                        myRet.AddProperty(Name:="SubObjAtts", DisplayName:="Mehrfachebeneninformation",
                                                PropertyType:=GetType(Collection), Description:="Objekte und Attributswerte der Zusammenstellung", Value:=GeomInfo.OOCObject.OOCSubObjects, Category:="Attributes", Editor:=New SubObjEditor)
                        myRet.pGeomInfo = GeomInfo
                        myRet.pOOCObject = GeomInfo.OOCObject
                    End If
                    ' Point geometries get an extra "ScalesToShow" string in its own "Maßstab"
                    ' category, holding lists such as "1000,2000,5000", ranges such as "1000-5000"
                    ' or "Alle".
                    If GeomInfo.OOCThemeGeomType = OOCGeometryType.ePointObject Then
                        If myRet Is Nothing Then myRet = New cAttributes
                        myRet.AddProperty(Name:="ScalesToShow", DisplayName:="Maßstabsbereich f. Anzeige",
                                              PropertyType:=GetType(String), Description:=("Maßstabsbereich, in welchem das/die OOCPunkt-Objekt(e) anzuzeigen sind." & vbNewLine & "Die einzelnen Maßstäbe können als Einzelwerte angegeben werden, z.B. '1000,2000,5000' oder durch Angabe eines Bereiches, z.b. '1000-5000' oder zur Bestimmung für alle Maßstäbe 'Alle'"), Value:=GeomInfo.ScalesToShow, Category:="Maßstab")
                    End If
                    ' pControl is attached last so it covers properties from every branch above;
                    ' when nothing was built, Nothing is returned.
                    If Not myRet Is Nothing Then
                        myRet.pControl = CallingControl
                    End If

                Catch ex As Exception
                End Try
            End If
            Return myRet
        End Function
        ''' <summary>
        ''' Builds only the scale-range property for annotations, taking no attribute definitions
        ''' into account.
        ''' </summary>
        Public Shared Function getAttfromGisAnno(ByRef GeomInfo As OOCAcad.OOCGeomInfo, CallingControl As UC_OOCAttributes) As UC_OOCAttributes.cAttributes
            Dim myRet As UC_OOCAttributes.cAttributes = Nothing
            If GeomInfo Is Nothing Then Return myRet
            Try
                Dim myAnnoRet As New cAttributes
                myAnnoRet.AddProperty(Name:="ScalesToShow", DisplayName:="Maßstabsbereich f. Anzeige",
                                          PropertyType:=GetType(String), Description:=("Maßstabsbereich, in welchem das/die Annotation-Objekt(e) anzuzeigen sind." & vbNewLine & "Die einzelnen Maßstäbe können als Einzelwerte angegeben werden, z.B. '1000,2000,5000' oder durch Angabe eines Bereiches, z.b. '1000-5000' oder zur Bestimmung für alle Maßstäbe 'Alle'"), Value:=GeomInfo.ScalesToShow, Category:="Maßstab")
                If Not myAnnoRet Is Nothing Then
                    myRet = myAnnoRet
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Annotation-Eigenschaften", ex)
            End Try
            Return myRet
        End Function
        ''' <summary>
        ''' Modal grid editor for the "SubObjAtts" property; it reads its state from the cAttributes
        ''' instance that is being edited.
        ''' </summary>
        Public Class SubObjEditor
            Inherits UITypeEditor
            Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object

                Dim myRet As Object = Nothing

                Dim myForm As New F_OOCMultipleObjects
                ' A grid with several selected objects passes an array as Instance, so that case
                ' gets only the message box.
                If TypeOf context.Instance Is UC_OOCAttributes.cAttributes Then
                    myForm.OOCObject = CType(context.Instance, UC_OOCAttributes.cAttributes).pOOCObject
                    ' The form is positioned relative to the AutoCAD main window and then shown as
                    ' a dialog owned by the stored control.
                    myForm.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                    myForm.myShowAsDialog(CType(context.Instance, UC_OOCAttributes.cAttributes).pControl)
                    If myForm.ButtonPressed_OK Then
                        ' The OK result is read from the form's object after the dialog closes.
                        myRet = myForm.OOCObject.OOCSubObjects
                    End If
                Else
                    MsgBox("Mehrfachebenen können nur einzeln bearbeitet werden")
                    myForm.ButtonPressed_OK = False
                End If

                ' The grid receives the value that was passed in.
                Return value
            End Function

            Public Overrides Function GetEditStyle(context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
                ' Modal style makes the grid show an ellipsis button that calls EditValue.
                Return UITypeEditorEditStyle.Modal
            End Function

            ''' <summary>
            ''' No preview is painted next to the value in the grid.
            ''' </summary>
            Public Overrides Function GetPaintValueSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
                Return False
            End Function
        End Class
    End Class
End Class
