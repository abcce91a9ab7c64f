' Shows an OOC object's attributes in an editor control, and can also act as an attribute filter
' with either single values or value ranges. The caller sets OOCObject, and for ranges also
' OOCObjectCompareFrom, then shows the form. Pressing OK or Cancel in the editor only hides the
' form, so the caller can still read OOCObject, ButtonPressed_OK or the attribute sets afterwards.
' ShowAsFilter switches panels and width, Resize keeps pLastWidthSingle in step, and
' compareAsFilter tests a geometry attribute collection against the shown values.
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Public Class F_OOCAttributes
    ''' <summary>
    ''' Both fields are set from the same value; the OOCObject getter chooses between them by the
    ''' editor's Cancel flag.
    ''' </summary>
    Private pOOCObjectOrig As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
    Private pOOCObjectMod As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
    Private pOOCObjectCompareFrom As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
    Private pCaptionDefault As String = "OOC-Attribute"
    ''' <summary>
    ''' 0 means plain editing, 1 means a single-value filter with its header panel, and 2 means a
    ''' range filter with the From panel shown beside the editor.
    ''' </summary>
    Private pShowAsFilter As Integer = 0
    ''' <summary>Values of ShowAsFilter: OFF = plain editing without filter panels.</summary>
    Public Enum eShowAsFilter
        OFF = 0
    End Enum
    Private pShowAsManualAttributes As Boolean = False
    ''' <summary>
    ''' Width of one editor column, which ShowAsFilter uses to restore the width and doubles for
    ''' range mode.
    ''' </summary>
    Private pLastWidthSingle As Integer = 0
    Private pCurrentSubObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = Nothing

    Private Sub F_OOCAttributes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ShowAsFilter = pShowAsFilter
        ' Reapplies the mode so the panels match it. In range mode the form holds two columns, so
        ' only half the width counts as one column.
        pLastWidthSingle = If(pShowAsFilter = 2, Me.Width / 2, Me.Width)
    End Sub

    Public Property CMDVisible_getDataFromExistingObject() As Boolean
        Get
            Return UC_OOCAttributes.CMD_getDataFromExistingObject.Visible
        End Get
        Set(ByVal value As Boolean)
            UC_OOCAttributes.CMD_getDataFromExistingObject.Visible = value
        End Set
    End Property
    Public Property OOCObject() As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
        Get
            ' After Cancel the caller gets the object as it was passed in, not the edited one.
            If UC_OOCAttributes.ButtonPressed_CANCEL Then
                Return pOOCObjectOrig
            Else
                Return pOOCObjectMod
            End If
        End Get
        Set(ByVal value As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
            Try
                pCurrentSubObject = Nothing
                pOOCObjectOrig = value
                pOOCObjectMod = value
                ' If this throws, for example on a Nothing value, the caption and editor update
                ' are skipped silently while both fields are already set.
                Me.Text = pCaptionDefault & " (" & CType(pOOCObjectOrig, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCBaseClass).Name & ")"
                UC_OOCAttributes.OOCObject = pOOCObjectMod
            Catch ex As Exception

            End Try

        End Set
    End Property
    Public Property CurrentSubObject() As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
        Get
            Return pCurrentSubObject
        End Get
        Set(ByVal value As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
            ' Shows the sub-object in the main editor in place of the main object. The OOCObject
            ' setter clears this field again.
            pCurrentSubObject = value
            UC_OOCAttributes.OOCObject = pCurrentSubObject
        End Set
    End Property
    Public Property OOCObjectCompareFrom() As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject
        Get
            ' On Cancel no compare object is handed back, whatever was set.
            If UC_OOCAttributes.ButtonPressed_CANCEL Then
                Return Nothing
            Else
                Return pOOCObjectCompareFrom
            End If
        End Get
        Set(ByVal value As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
            Try
                pOOCObjectCompareFrom = value
                UC_OOCAttributesFrom.OOCObject = pOOCObjectCompareFrom
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public ReadOnly Property OOCObjectAtts() As UC_OOCAttributes.cAttributes
        Get
            Return UC_OOCAttributes.OOCAttributes
        End Get
    End Property
    Public ReadOnly Property OOCObjectAttsFrom() As UC_OOCAttributes.cAttributes
        Get
            Return UC_OOCAttributesFrom.OOCAttributes
        End Get
    End Property

    Public ReadOnly Property ButtonPressed_OK() As Boolean
        Get
            Return UC_OOCAttributes.ButtonPressed_OK
        End Get
    End Property
    Public ReadOnly Property ButtonPressed_CANCEL() As Boolean
        Get
            ' This is true whenever OK was not pressed, including when no button was pressed at
            ' all. The getters above instead test the editor's own Cancel flag.
            Return Not (UC_OOCAttributes.ButtonPressed_OK)
        End Get
    End Property

    Public Property ShowAsFilter() As Integer
        Get
            Return pShowAsFilter
        End Get
        Set(ByVal value As Integer)
            ' Values other than 0, 1 or 2 are stored without changing panels or width.
            Me.SuspendLayout()
            Select Case value
                Case 0
                    PAN_HeaderValueSingle.Visible = False
                    PAN_HeaderValueRange.Visible = False
                    PAN_ValFrom.Visible = False
                    Me.Width = pLastWidthSingle
                Case 1
                    PAN_HeaderValueSingle.Visible = True
                    PAN_HeaderValueRange.Visible = False
                    PAN_ValFrom.Visible = False
                    ' PAN_ValFrom is hidden before Width is set, so the Resize this raises records
                    ' the full width as the single column.
                    Me.Width = pLastWidthSingle
                Case 2
                    PAN_HeaderValueSingle.Visible = False
                    PAN_HeaderValueRange.Visible = True
                    ' The From panel becomes visible before the width doubles, so Resize halves it
                    ' back. For example, a single width of 600 gives a form of 1200 and a From
                    ' panel of 600, and pLastWidthSingle stays 600.
                    PAN_ValFrom.Visible = True
                    Me.Width = pLastWidthSingle * 2
            End Select
            pShowAsFilter = value
            Me.ResumeLayout()
        End Set
    End Property
    Public Function setLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As Point
        Dim calcPoint As Point = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAppWindowLocation(AcadWindow)
        Dim AcadWindowSize As Size = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAppWindowSize(AcadWindow)
        ' Centres the form on the AutoCAD window. For example, a window at (100,50) of 1600x900
        ' has its centre at (900,500); a 600x400 form then goes to (600,300).
        calcPoint = calcPoint + New Size(AcadWindowSize.Width / 2, AcadWindowSize.Height / 2)
        calcPoint = Point.Subtract(calcPoint, New Size(Me.Width / 2, Me.Height / 2))
        Me.Location = calcPoint
        Return calcPoint
    End Function
    Public Sub setSize(NewSize As Size)
        ' Both bounds are strict, so a size such as 500x800 is ignored and the current size stays.
        If NewSize.Width > 500 AndAlso NewSize.Height > 300 Then
            Me.Size = NewSize
        End If
    End Sub

    Public Property ManualAttributes As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc
        Get
            Return UC_OOCAttributes.ManualAttributes
        End Get
        Set(value As TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc)
            pShowAsManualAttributes = True
            UC_OOCAttributes.ManualAttributes = value
        End Set
    End Property

    Private Sub UC_OOCAttributes_ButtonPressed() Handles UC_OOCAttributes.ButtonPressed
        If UC_OOCAttributes.ButtonPressed_OK Then
            ' Hide rather than Close keeps the form and its editors alive for the caller to read
            ' the result.
            Me.Hide()
        ElseIf UC_OOCAttributes.ButtonPressed_CANCEL Then
            Me.Hide()
        ElseIf UC_OOCAttributes.ButtonPressed_HELP Then
        End If
    End Sub
    Public Function compareAsFilter(ByRef GeomAttColl As Collection) As Boolean
        compareAsFilter = False

        ' The From editor holds the lower bounds and the main editor holds the single value or the
        ' upper bound.
        Dim tmpAttsFrom As UC_OOCAttributes.cAttributes = UC_OOCAttributesFrom.SelectedObject
        Dim tmpAttsFilter As UC_OOCAttributes.cAttributes = UC_OOCAttributes.SelectedObject

        ' With nothing to compare on either side the result counts as a match. A missing
        ' collection or a missing filter set alone counts as no match.
        If GeomAttColl Is Nothing AndAlso tmpAttsFrom Is Nothing AndAlso tmpAttsFilter Is Nothing Then
            compareAsFilter = True
            Exit Function
        ElseIf GeomAttColl Is Nothing OrElse tmpAttsFilter Is Nothing Then
            compareAsFilter = False
            Exit Function
        End If

        compareAsFilter = True

        For Each GeomAtt As TORTERIO.OOC.OOCKernel.TORTERIOAttribute In GeomAttColl
            ' OOCObjectID is never compared. Any other attribute that has no entry in the filter
            ' set ends the loop with no match.
            If GeomAtt.Name <> "OOCObjectID" AndAlso tmpAttsFilter.Item(GeomAtt.Name) IsNot Nothing Then
                Try
                    ' The branch in compareValues is chosen from the runtime type name of the
                    ' filter value, not of the geometry value.
                    Dim tmpAttTypeName As String = tmpAttsFilter.Item(GeomAtt.Name).GetType.ToString
                    If ShowAsFilter = 1 Then
                        Dim FilterVal1 As Object = tmpAttsFilter.Item(GeomAtt.Name)
                        If compareValues(FilterVal1, GeomAtt.Value, tmpAttTypeName) = False Then
                            compareAsFilter = False
                            Exit For
                        End If
                    Else
                        ' In any mode other than 1, the range compare is used. If the From set is
                        ' Nothing, the exception this raises is caught below and gives no match.
                        Dim FilterVal1 As Object = tmpAttsFrom.Item(GeomAtt.Name)
                        Dim FilterVal2 As Object = tmpAttsFilter.Item(GeomAtt.Name)
                        If compareValues(FilterVal1, FilterVal2, GeomAtt.Value, tmpAttTypeName) = False Then
                            compareAsFilter = False
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    compareAsFilter = False
                    Exit For
                End Try
            ElseIf GeomAtt.Name <> "OOCObjectID" Then
                compareAsFilter = False
                Exit For
            End If
        Next

    End Function
    Private Function compareValues(ByVal FilterVal As Object, ByVal GeomVal As Object, ByVal ValTypeStr As String) As Boolean
        compareValues = False
        Try
            ' The first three letters of the part taken from the upper-cased type name select the
            ' branch. Any other prefix falls through and leaves the result False.
            Dim typStr As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ValTypeStr.ToUpper, -1, ".")
            Select Case Microsoft.VisualBasic.Left(typStr, 3).ToUpper
                Case ("STR")
                    Dim tmpSearchStr As String = CType(FilterVal, String)
                    Dim tmpActVal As String = CType(GeomVal, String)
                    ' A pattern containing * or ? is matched with Like, so "AB*" matches "ABC".
                    ' Otherwise the text must be exactly equal.
                    If tmpSearchStr.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                        compareValues = tmpActVal Like tmpSearchStr
                    Else
                        compareValues = (tmpActVal = tmpSearchStr)
                    End If
                Case ("DOU")
                    ' Commas become dots because Val only reads a dot as the decimal sign; for
                    ' example, "2,5" gives 2.5 instead of 2.
                    Dim tmpSearchVal As Double = Val(FilterVal.ToString.Replace(",", "."))
                    Dim tmpActVal As Double = Val(GeomVal.ToString.Replace(",", "."))
                    compareValues = (tmpActVal = tmpSearchVal)
                Case "INT", "LON" 'integer and long
                    ' Val returns a Double that is rounded when assigned to Long, so "2,5" gives
                    ' 2.5, which rounds to 2, and it then equals a filter value of 2.
                    Dim tmpSearchVal As Long = Val(FilterVal.ToString.Replace(",", "."))
                    Dim tmpActVal As Long = Val(GeomVal.ToString.Replace(",", "."))
                    compareValues = (tmpActVal = tmpSearchVal)
                Case ("BOO")
                    Dim tmpSearchValString As String = Microsoft.VisualBasic.Left(FilterVal.ToString, 1).ToUpper
                    ' Only a first letter of T, W or 1 counts as true; anything else, including an
                    ' empty string, counts as false.
                    Dim tmpSearchVal As Boolean = ((tmpSearchValString = "T") Or (tmpSearchValString = "W") Or (tmpSearchValString = "1"))
                    Dim tmpActValString As String = Microsoft.VisualBasic.Left(GeomVal.ToString, 1).ToUpper
                    Dim tmpActVal As Boolean = ((tmpActValString = "T") Or (tmpActValString = "W") Or (tmpActValString = "1"))
                    compareValues = (tmpActVal = tmpSearchVal)
            End Select
        Catch ex As Exception

        End Try

    End Function
    Private Function compareValues(ByVal FilterValFrom As Object, ByVal FilterValTo As Object, ByVal GeomVal As Object, ByVal ValTypeStr As String) As Boolean
        compareValues = False
        ' In single-value mode the range compare never matches; compareAsFilter only calls it in
        ' the other modes.
        If ShowAsFilter = 1 Then Exit Function

        Try
            Dim typStr As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(ValTypeStr.ToUpper, -1, ".")
            Select Case Microsoft.VisualBasic.Left(typStr, 3).ToUpper
                Case ("STR")
                    Dim tmpSearchStrFrom As String = CType(FilterValFrom, String)
                    Dim tmpSearchStrTo As String = CType(FilterValTo, String)
                    ' Two empty bounds accept every string. Otherwise both bounds are inclusive
                    ' under VB string comparison.
                    If tmpSearchStrFrom = "" AndAlso tmpSearchStrTo = "" Then
                        compareValues = True
                    Else
                        Dim tmpActVal As String = CType(GeomVal, String)
                        compareValues = (tmpActVal >= tmpSearchStrFrom AndAlso tmpActVal <= tmpSearchStrTo)
                    End If
                Case ("DOU")
                    Dim tmpSearchValFrom As Double = Val(FilterValFrom.ToString.Replace(",", "."))
                    Dim tmpSearchValTo As Double = Val(FilterValTo.ToString.Replace(",", "."))
                    Dim tmpActVal As Double = Val(GeomVal.ToString.Replace(",", "."))
                    ' Bounds are inclusive, so a range of 1 to 5 matches 5 as well as 1.
                    compareValues = (tmpActVal >= tmpSearchValFrom AndAlso tmpActVal <= tmpSearchValTo)
                Case "INT", "LON" 'integer and long
                    Dim tmpSearchValFrom As Long = Val(FilterValFrom.ToString.Replace(",", "."))
                    Dim tmpSearchValTo As Long = Val(FilterValTo.ToString.Replace(",", "."))
                    Dim tmpActVal As Long = Val(GeomVal.ToString.Replace(",", "."))
                    compareValues = (tmpActVal >= tmpSearchValFrom AndAlso tmpActVal <= tmpSearchValTo)
                Case ("BOO")
                    Dim tmpSearchValFromString As String = Microsoft.VisualBasic.Left(FilterValFrom.ToString, 1).ToUpper
                    Dim tmpSearchValToString As String = Microsoft.VisualBasic.Left(FilterValTo.ToString, 1).ToUpper

                    Dim tmpSearchValFrom As Boolean = ((tmpSearchValFromString = "T") Or (tmpSearchValFromString = "W") Or (tmpSearchValFromString = "1"))
                    Dim tmpSearchValTo As Boolean = ((tmpSearchValToString = "T") Or (tmpSearchValToString = "W") Or (tmpSearchValToString = "1"))

                    Dim tmpActValString As String = Microsoft.VisualBasic.Left(GeomVal.ToString, 1).ToUpper
                    Dim tmpActVal As Boolean = ((tmpActValString = "T") Or (tmpActValString = "W") Or (tmpActValString = "1"))
                    ' Differing bounds, one true and one false, accept either value. Equal bounds
                    ' require the value to equal them.
                    If tmpSearchValFrom <> tmpSearchValTo Then
                        compareValues = True
                    Else
                        compareValues = (tmpActVal = tmpSearchValFrom)
                    End If
            End Select
        Catch ex As Exception

        End Try

    End Function

    Private Sub F_OOCAttributes_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' In range mode the form holds two equal columns: the From panel takes the left half and
        ' the recorded single width is that half.
        If PAN_ValFrom.Visible Then
            PAN_ValFrom.Width = Me.Width / 2
            pLastWidthSingle = Me.Width / 2
        Else
            pLastWidthSingle = Me.Width
        End If
    End Sub

    ''' <summary>
    ''' Wired to MouseUp rather than Click. It switches the form into range mode, which doubles its
    ''' width.
    ''' </summary>
    Private Sub CMD_ChangeToValueRangle_Click(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CMD_ChangeToValueRangle.MouseUp
        ShowAsFilter = 2
    End Sub

    Private Sub CMD_ChangeToValueSingle_Click(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CMD_ChangeToValueSingle.MouseUp
        ' Returns the form to single-value filter mode, which hides the From panel and restores
        ' one column's width.
        ShowAsFilter = 1
    End Sub


End Class
