' A user control that edits attributes in a property grid in one of three modes, chosen by the
' property set last. Setting OOCObject clears the info array and the manual flag. Setting
' OOCGeomInfoColl clears the object and builds one grid object per geometry or annotation info.
' Setting ManualAttributes sets the manual flag. PG_Attributes_PropertyValueChanged writes edits
' back only in the first two modes, so one of these setters must run before the user edits. The
' pick button copies attribute values from a drawing element at a picked point into the grid. The
' three buttons store a code and raise ButtonPressed, and the splitter position is saved and
' restored as a percentage.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.TORTERIOStringLib
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Partial Public Class UC_OOCAttributes

    ''' <summary>
    ''' Captured in Load before ButtonsShow(False) can set MinimumSize to zero, so ButtonsShow(True)
    ''' can still grow the control back to its designed minimum.
    ''' </summary>
    Private pMinSize As Drawing.Size
    ''' <summary>
    ''' Holds 0 for none, 1 for OK, 2 for Cancel and 4 for Help, read through the ButtonPressed_*
    ''' properties. Nothing in this class sets it back to 0.
    ''' </summary>
    Private pButtonPressed As Byte
    ''' <summary>
    ''' When this is non-empty, grid edits are written to these infos. The OOCObject setter sets it
    ''' to Nothing, so only one of the two modes is active at a time.
    ''' </summary>
    Private pOOCGeomInfoColl() As OOCGeomInfo
    Private pOOCObject As OOCObject
    ''' <summary>
    ''' Built by the OOCGeomInfoColl setter, with geometry infos here and annotation infos in
    ''' pLocalAttributesAnno.
    ''' </summary>
    Private pLocalAttributesGeom() As cAttributes
    Private pLocalAttributesAnno() As cAttributes
    Private pShowReadOnly As Boolean = False
    ''' <summary>
    ''' Set only by ManualAttributes. While it is true, grid edits stay in the descriptor and are
    ''' not written back.
    ''' </summary>
    Private pShowAsManualAttributes As Boolean = False

    ''' <summary>
    ''' Raised after pButtonPressed is set, so handlers can read which button was pressed.
    ''' </summary>
    Public Event ButtonPressed()
    ''' <summary>
    ''' Raised only in info-array mode, and raised even when no info actually changed.
    ''' </summary>
    Public Event PropertyChanged()

#Region "Events"
    Private Sub UC_OOCAttributes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Copies the designer minimum before any call to ButtonsShow can change MinimumSize.
        pMinSize = Me.MinimumSize
    End Sub
    Private Sub CMD_getDataFromExistingObject_Click(sender As Object, e As EventArgs) Handles CMD_getDataFromExistingObject.Click
        ' The parent form is hidden so the user can pick in the drawing. Because exceptions are
        ' swallowed below, the form is always shown again at the end.
        Me.ParentForm.Hide()
        Dim AcaDoc As Autodesk.AutoCAD.ApplicationServices.Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
        Dim mOOCKernelConnDoc As OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc
        Try
            Dim UniversalNumberLocation As Autodesk.AutoCAD.Geometry.Point3d = Nothing
            Dim bolPointOK As Boolean = False
            ' bolPointOK stays False when the pick is not completed, and in that case nothing
            ' below runs.
            TORTERIOAcadConn.TORTERIOAcTools.getPoint(AcaDoc.Editor, "Position für Informationsabfrage zeigen: ", UniversalNumberLocation, bolPointOK, 588, False)
            If bolPointOK Then

                ' Converts the picked point to world coordinates before the kernel is queried by
                ' position.
                Dim mWcsPoint As Autodesk.AutoCAD.Geometry.Point3d = TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(AcaDoc, UniversalNumberLocation)
                Dim mOOCGeomColl As TORTERIOArray = mOOCKernelConnDoc.Kernel_GetElementsByPoint(New OOCGeomBaseXYZR(mWcsPoint.X, mWcsPoint.Y, mWcsPoint.Z, 0, 0))
                If Not mOOCGeomColl Is Nothing AndAlso mOOCGeomColl.Count > 0 Then
                    Dim bolFoundTheme As Boolean = False
                    For Each tmpOOCGeom As OOCGeomBase In mOOCGeomColl
                        ' Only elements of the same theme as pOOCObject are used here, so this
                        ' path expects the control to have been loaded through OOCObject.
                        If tmpOOCGeom.Theme.ID = pOOCObject.ThemeVID Then
                            bolFoundTheme = True
                            Dim bolTheme As Boolean = False
                            Dim mAttributes As cAttributes = SelectedObject
                            For Each tmpAtt As TORTERIOAttribute In tmpOOCGeom.Attributes
                                ' The object ID attribute is skipped so the grid object keeps its
                                ' own ID.
                                If Not tmpAtt.Key = "TORTERIOKey_OOCObjectID" Then
                                    For Each tmpAttProp As TORTERIOTypeDescriptor.TORTERIOTypeDesc.TORTERIOTypeDescProperty In mAttributes.GetProperties
                                        ' Grid property names are the attribute keys without the
                                        ' "TORTERIOKey_" prefix.
                                        If "TORTERIOKey_" & tmpAttProp.Name = tmpAtt.Key Then
                                            ' Matching pairs a key such as "TORTERIOKey_Width"
                                            ' with the grid property "Width". The value goes both
                                            ' into the grid object and into the configured
                                            ' attribute's ValDefault, so the defaults follow the
                                            ' picked element.
                                            tmpAttProp.SetValue(mAttributes, tmpAtt.Value)
                                            bolTheme = True
                                            Dim m As OOC.OOCConfig.OOCConfigData.OOCObjectAttribute = pOOCObject.OOCAttributeColl(False)(tmpAtt.Key)
                                            m("ValDefault") = tmpAtt.Value
                                            ' Only the first matching grid property receives the
                                            ' value.
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                            'Refresh
                            Dim mTmpObject As Object = SelectedObject
                            ' Clearing the selection and then setting the same object again makes
                            ' the grid rebuild its rows from the values just written.
                            SelectedObject = Nothing
                            SelectedObject = mTmpObject
                        End If
                    Next
                    ' Fallback when no element at the point has the same theme: values are taken
                    ' from the first element, whatever its theme.
                    If bolFoundTheme = False Then
                        'Read first Object
                        For Each tmpOOCGeom As OOCGeomBase In mOOCGeomColl
                            bolFoundTheme = True
                            Dim bolTheme As Boolean = False
                            Dim mAttributes As cAttributes = SelectedObject
                            For Each tmpAtt As TORTERIOAttribute In tmpOOCGeom.Attributes
                                If Not tmpAtt.Key = "TORTERIOKey_OOCObjectID" Then
                                    For Each tmpAttProp As TORTERIOTypeDescriptor.TORTERIOTypeDesc.TORTERIOTypeDescProperty In mAttributes.GetProperties
                                        If "TORTERIOKey_" & tmpAttProp.Name = tmpAtt.Key Then
                                            tmpAttProp.SetValue(mAttributes, tmpAtt.Value)
                                            bolTheme = True
                                            Dim m As OOC.OOCConfig.OOCConfigData.OOCObjectAttribute = pOOCObject.OOCAttributeColl(False)(tmpAtt.Key)
                                            m("ValDefault") = tmpAtt.Value
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next

                            'Refresh
                            Dim mTmpObject As Object = SelectedObject
                            SelectedObject = Nothing
                            SelectedObject = mTmpObject
                            ' Exit For limits the fallback to the first element of the collection.
                            Exit For
                        Next
                        If bolFoundTheme = False Then
                            'Kein Objekt gelesen
                            TORTERIOMessaging.MessageAdd2("Kein OOC-Objekt des gleichen OOC-Thema's an angegebener Position vorhanden", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    End If
                Else
                    ' Shown when the kernel returns no element at the picked point.
                    TORTERIOMessaging.MessageAdd2("Kein OOC-Objekt an angegebener Position vorhanden", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If
        Catch ex As Exception
        End Try
        ' Reached after the Try block in every case, including a cancelled pick or a swallowed
        ' exception.
        Me.ParentForm.Show()
    End Sub

#End Region

#Region "Properties Attributes"
    ''' <summary>
    ''' Switching to single-object mode also clears any info array, so later edits update this
    ''' object's attribute defaults.
    ''' </summary>
    Public Property OOCObject() As OOCObject
        Get
            Return pOOCObject
        End Get
        Set(ByVal value As OOCObject)
            pShowAsManualAttributes = False
            pOOCGeomInfoColl = Nothing
            pOOCObject = value
            ' The grid is assigned directly here, not through SelectedObject, so an exception from
            ' this assignment is not swallowed.
            Dim tmpAttributes As cAttributes = cAttributes.getAttfromOOCObject(value)
            Me.PG_Attributes.SelectedObject = tmpAttributes
        End Set
    End Property
    Public ReadOnly Property OOCAttributes() As cAttributes
        Get
            Return SelectedObject
        End Get
    End Property
    ''' <summary>
    ''' Switching to info-array mode clears pOOCObject and rebuilds both local arrays on every
    ''' assignment.
    ''' </summary>
    Public Property OOCGeomInfoColl() As OOCGeomInfo()
        Get
            Return pOOCGeomInfoColl
        End Get
        Set(ByVal value() As OOCGeomInfo)
            pOOCGeomInfoColl = value
            pOOCObject = Nothing
            If Not pOOCGeomInfoColl Is Nothing AndAlso pOOCGeomInfoColl.GetLength(0) > 0 Then
                ' ReDim to -1 creates empty arrays with an upper bound of -1. The append pattern
                ' below then writes the first item at index 0.
                ReDim pLocalAttributesGeom(-1)
                ReDim pLocalAttributesAnno(-1)
                For i As Integer = 0 To value.GetUpperBound(0)
                    If pOOCGeomInfoColl(i).IsGisGeom Then
                        ' Infos that are neither geometry nor annotation, and builders that return
                        ' Nothing, add no entry.
                        Dim tmpAttributes As cAttributes = cAttributes.getAttfromGeomInfo(pOOCGeomInfoColl(i), Me)
                        If Not tmpAttributes Is Nothing Then
                            ReDim Preserve pLocalAttributesGeom(pLocalAttributesGeom.GetUpperBound(0) + 1)
                            pLocalAttributesGeom(pLocalAttributesGeom.GetUpperBound(0)) = tmpAttributes
                        End If
                    ElseIf pOOCGeomInfoColl(i).IsGisAnno Then
                        Dim tmpAttributes As cAttributes = cAttributes.getAttfromGisAnno(pOOCGeomInfoColl(i), Me)
                        If Not tmpAttributes Is Nothing Then
                            ReDim Preserve pLocalAttributesAnno(pLocalAttributesAnno.GetUpperBound(0) + 1)
                            pLocalAttributesAnno(pLocalAttributesAnno.GetUpperBound(0)) = tmpAttributes
                        End If
                    End If
                Next

                ' Geometry wins when both kinds exist. With 2 geometry and 3 annotation infos, the
                ' grid shows the 2 geometry objects, but edits still walk all 5 infos in
                ' PropertyValueChanged.
                If pLocalAttributesGeom.GetUpperBound(0) >= 0 AndAlso pLocalAttributesAnno.GetUpperBound(0) >= 0 Then
                    Me.PG_Attributes.SelectedObjects = pLocalAttributesGeom
                ElseIf pLocalAttributesGeom.GetUpperBound(0) >= 0 Then
                    Me.PG_Attributes.SelectedObjects = pLocalAttributesGeom
                ElseIf pLocalAttributesAnno.GetUpperBound(0) >= 0 Then
                    Me.PG_Attributes.SelectedObjects = pLocalAttributesAnno
                Else
                    'Keine Objekte
                    Me.PG_Attributes.SelectedObjects = Nothing
                End If
            Else
                ' A Nothing or empty array clears the grid.
                Me.PG_Attributes.SelectedObjects = Nothing
            End If
        End Set
    End Property
    Public Property ManualAttributes() As TORTERIOTypeDesc
        Get
            Return SelectedObject
        End Get
        Set(ByVal value As TORTERIOTypeDesc)
            pShowAsManualAttributes = True
            ' The flag is set before the assignment so any edit event for the descriptor is
            ' ignored.
            SelectedObject = value
        End Set
    End Property

    ''' <summary>
    ''' Exceptions from the grid are swallowed, so the caller gets no signal when an assignment
    ''' fails.
    ''' </summary>
    Public Property SelectedObjects() As Object()
        Get
            Return PG_Attributes.SelectedObjects
        End Get
        Set(ByVal value() As Object)
            Try
                PG_Attributes.SelectedObjects = value
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Property SelectedObject() As Object
        Get
            Return PG_Attributes.SelectedObject
        End Get
        Set(ByVal value As Object)
            Try
                PG_Attributes.SelectedObject = value
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Showing the buttons only grows the control to pMinSize and does not restore MinimumSize.
    ''' Hiding them sets MinimumSize to zero so the control can shrink freely.
    ''' </summary>
    Public Property ButtonsShow() As Boolean
        Get
            Return PAN_YesNoHelp.Visible
        End Get
        Set(ByVal value As Boolean)
            Try
                If value Then
                    If Me.Width < pMinSize.Width Then Me.Width = pMinSize.Width
                    If Me.Height < pMinSize.Height Then Me.Height = pMinSize.Height
                End If
            Catch ex As Exception
            Finally
                Try
                    If Not value Then
                        Me.MinimumSize = New Size(0, 0)
                    End If
                Catch ex As Exception
                End Try
            End Try
            PAN_YesNoHelp.Visible = value
        End Set
    End Property

    Public Property ShowReadOnly As Boolean
        Get
            Return pShowReadOnly
        End Get
        Set(ByVal value As Boolean)
            ' Read-only mode disables the whole grid instead of marking single properties
            ' read-only.
            PG_Attributes.Enabled = Not value
            pShowReadOnly = value
        End Set
    End Property

    Public ReadOnly Property ButtonPressed_NONE() As Boolean
        Get
            Return pButtonPressed = 0
        End Get
    End Property
    Public ReadOnly Property ButtonPressed_OK() As Boolean
        Get
            Return pButtonPressed = 1
        End Get
    End Property
    Public ReadOnly Property ButtonPressed_CANCEL() As Boolean
        Get
            Return pButtonPressed = 2
        End Get
    End Property
    Public ReadOnly Property ButtonPressed_HELP() As Boolean
        Get
            Return pButtonPressed = 4
        End Get
    End Property

#End Region

#Region "Events Methods"
    Private Sub PAN_Main_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PAN_Main.Resize
        Try
            ' The help pane under the grid is shown only while the panel is taller than 156
            ' pixels.
            PG_Attributes.HelpVisible = (PAN_Main.Height > 156)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The code is stored before the event is raised so handlers see the new value.
    ''' </summary>
    Private Sub CMD_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        pButtonPressed = 1
        RaiseEvent ButtonPressed()
    End Sub
    Private Sub CMD_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Cancel.Click
        pButtonPressed = 2
        RaiseEvent ButtonPressed()
    End Sub

    Private Sub CMD_Help_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Help.Click
        pButtonPressed = 4
        RaiseEvent ButtonPressed()
    End Sub
    Private Sub PG_Attributes_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles PG_Attributes.PropertyValueChanged
        If pShowAsManualAttributes Then Exit Sub
        ' Info-array mode: the edit is applied to every info it concerns, and all changed infos
        ' are then sent in one batch.
        If Not pOOCGeomInfoColl Is Nothing AndAlso pOOCGeomInfoColl.GetLength(0) > 0 Then
            Dim ObjectsToModify As New Collection
            Dim bolAnno As Boolean = False
            Dim bolGeom As Boolean = False
            For Each tmpOOCGeomInfo As OOCGeomInfo In pOOCGeomInfoColl
                If tmpOOCGeomInfo.IsGisGeom Then
                    Try 'falls Attribut nicht vorhanden, dann hinzufügen
                        ' ScalesToShow is a member of the info itself, not a keyed attribute, so
                        ' it is handled separately.
                        If Not e.ChangedItem.PropertyDescriptor.Name = "ScalesToShow" Then
                            Dim tmpAtt As TORTERIOAttribute = Nothing
                            Try
                                ' Values are compared as strings, so 5 and "5" count as equal and
                                ' cause no update. A Nothing value is always overwritten.
                                tmpAtt = tmpOOCGeomInfo.OOCAttributes("TORTERIOKey_" & e.ChangedItem.PropertyDescriptor.Name)
                                If tmpAtt.Value Is Nothing OrElse tmpAtt.Value.ToString <> e.ChangedItem.Value.ToString() Then
                                    tmpAtt.Value = e.ChangedItem.Value
                                    ObjectsToModify.Add(tmpOOCGeomInfo)
                                    bolGeom = True
                                End If
                            Catch ex As Exception
                                ' Any exception from the lookup or the comparison is treated as a
                                ' missing attribute, so a new attribute is added.
                                tmpAtt = New TORTERIOAttribute(e.ChangedItem.PropertyDescriptor.Name, e.ChangedItem.Value)
                                tmpOOCGeomInfo.OOCAttributes.Add(tmpAtt, tmpAtt.Key)
                                ObjectsToModify.Add(tmpOOCGeomInfo)
                                bolGeom = True
                            End Try
                        Else
                            ' A ScalesToShow change on a geometry info sets bolAnno, not bolGeom.
                            If tmpOOCGeomInfo.ScalesToShow <> e.ChangedItem.Value.ToString Then
                                tmpOOCGeomInfo.ScalesToShow = e.ChangedItem.Value.ToString
                                ObjectsToModify.Add(tmpOOCGeomInfo)
                                bolAnno = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf tmpOOCGeomInfo.IsGisAnno Then
                    ' Annotation infos respond only to ScalesToShow and ignore every other edited
                    ' property.
                    If e.ChangedItem.PropertyDescriptor.Name = "ScalesToShow" Then
                        If tmpOOCGeomInfo.ScalesToShow <> e.ChangedItem.Value.ToString Then
                            tmpOOCGeomInfo.ScalesToShow = e.ChangedItem.Value.ToString
                            ObjectsToModify.Add(tmpOOCGeomInfo)
                            bolAnno = True
                        End If
                    End If
                End If
            Next
            ' With one geometry info and one annotation info whose ScalesToShow both differ, 2
            ' objects are sent with bolGeom False and bolAnno True.
            If ObjectsToModify.Count > 0 Then OOCGeomInfo.AttChangedMultiple(ObjectsToModify, bolGeom, bolAnno)
            RaiseEvent PropertyChanged()
        ElseIf Not pOOCObject Is Nothing AndAlso Not pOOCObject.OOCAttributeColl(False) Is Nothing AndAlso pOOCObject.OOCAttributeColl(False).Count > 0 Then
            Try
                ' Single-object mode: the edited value becomes the ValDefault of the configured
                ' attribute under the prefixed key.
                Dim mOOCAttribute As OOC.OOCConfig.OOCConfigData.OOCObjectAttribute = pOOCObject.OOCAttributeColl(False)("TORTERIOKey_" & e.ChangedItem.PropertyDescriptor.Name)
                mOOCAttribute("ValDefault") = e.ChangedItem.Value
                ' s is the property grid, so this is the form hosting the control.
                Dim mFrm As System.Windows.Forms.Form = CType(s, PropertyGrid).ParentForm
                If Not mFrm Is Nothing Then
                    ' The form is recognised by its name and told that properties changed.
                    If mFrm.Name = "F_OOCMultipleObjects" Then
                        CType(mFrm, F_OOCMultipleObjects).pPropertiesChanged = True
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The restore waits for the next Resize, because the grid widths are only meaningful after
    ''' layout. The handler removes itself, so it runs once per call.
    ''' </summary>
    Public Sub restorePropGridColWidthPercent()
        AddHandler Me.Resize, AddressOf resizeEventTemp
    End Sub
    Private Sub resizeEventTemp(sender As System.Object, e As System.EventArgs)
        RemoveHandler Me.Resize, AddressOf resizeEventTemp
        Try
            Dim savedColWidthPercent As Integer = My.Settings.OOCAttForm_SplitterPosPercent
            ' Stored values of 0 or less, or 100 or more, fall back to 50.
            If savedColWidthPercent <= 0 OrElse savedColWidthPercent >= 100 Then savedColWidthPercent = 50
            ' Reflection reads the grid's non-public gridView field and its width methods. Any
            ' failure is swallowed and leaves the splitter where it was.
            Dim fld As Reflection.FieldInfo = PG_Attributes.GetType().GetField("gridView", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim gridView As Control = DirectCast(fld.GetValue(PG_Attributes), Control)
            Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod
            Dim miLabelWidth As System.Reflection.MethodInfo = gridView.GetType().GetMethod("GetLabelWidth", flags)
            Dim miSplitterWidth As System.Reflection.MethodInfo = gridView.GetType().GetMethod("GetSplitterWidth", flags)
            Dim miValueWidth As System.Reflection.MethodInfo = gridView.GetType().GetMethod("GetValueWidth", flags)
            Dim miMoveSplitterTo As System.Reflection.MethodInfo = gridView.GetType().GetMethod("MoveSplitterTo", flags)

            Dim propGridLabelWidth As Integer = CInt(miLabelWidth.Invoke(gridView, Nothing))
            Dim propGridSplitterWidth As Integer = CInt(miSplitterWidth.Invoke(gridView, Nothing))
            Dim propGridValueWidth As Integer = CInt(miValueWidth.Invoke(gridView, Nothing))
            ' With label 120, splitter 4 and value 276, the total is 400, and a saved 30% moves
            ' the splitter to 120.
            Dim newWidth As Integer = CInt((propGridLabelWidth + propGridSplitterWidth + propGridValueWidth) * (savedColWidthPercent / 100))
            miMoveSplitterTo.Invoke(gridView, New Object() {newWidth})
            gridView.Invalidate()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stores the label share of the total grid width as a whole percent in My.Settings, the value
    ''' that resizeEventTemp reads.
    ''' </summary>
    Public Sub savePropGidColWidthPercent()
        Try
            Dim fld As Reflection.FieldInfo = PG_Attributes.GetType().GetField("gridView", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim gridView As Control = DirectCast(fld.GetValue(PG_Attributes), Control)
            Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod
            Dim miLabelWidth As System.Reflection.MethodInfo = gridView.GetType().GetMethod("GetLabelWidth", flags)
            Dim miSplitterWidth As System.Reflection.MethodInfo = gridView.GetType().GetMethod("GetSplitterWidth", flags)
            Dim miValueWidth As System.Reflection.MethodInfo = gridView.GetType().GetMethod("GetValueWidth", flags)
            Dim propGridLabelWidth As Integer = CInt(miLabelWidth.Invoke(gridView, Nothing))
            Dim propGridSplitterWidth As Integer = CInt(miSplitterWidth.Invoke(gridView, Nothing))
            Dim propGridValueWidth As Integer = CInt(miValueWidth.Invoke(gridView, Nothing))
            ' With label 100, splitter 4 and value 296, 100/400 gives 25. A zero total gives NaN,
            ' which CInt rejects, so the exception is swallowed and the setting is left unchanged.
            Dim newPercent As Integer = CInt((propGridLabelWidth / (propGridLabelWidth + propGridSplitterWidth + propGridValueWidth)) * 100)
            My.Settings.OOCAttForm_SplitterPosPercent = newPercent
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
