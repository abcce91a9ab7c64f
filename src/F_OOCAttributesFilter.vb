' A filter dialog builds one filter row per distinct attribute of one or several OOC objects and
' shows the rows in a grid where the user ticks attributes and enters a single value or a
' start/end range. On OK, cAttribute.evalFilterInputs parses each ticked row's text into typed
' bounds (pValStr0/1, pValInt0/1, pValDbl0/1, pValBool0/1). compareAsFilter then tests a
' geometry's attribute collection against those bounds, so it has to run after a successful OK.
' pAttsInternal is the shared state: it is keyed by upper-cased attribute name, bound to the grid,
' read by validation and read by comparison.
Imports TORTERIO.TORTERIOTools
Imports DI = TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor

Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel

Public Class F_OOCAttributesFilter
    ''' <summary>
    ''' Last object passed to OOCObject; only its attributes were used to build pAttsInternal.
    ''' </summary>
    Private pOOCObject As OOCConfigData.OOCObject
    ''' <summary>
    ''' Last collection passed to OOCObjects; its elements must be OOCObject instances, or the For
    ''' Each cast fails.
    ''' </summary>
    Private pOOCObjects As Collection = Nothing
    ''' <summary>
    ''' One cAttribute per attribute name, keyed by cAttribute.Key (the upper-cased name). It is the
    ''' grid's data source, and it is the lookup table compareAsFilter uses through
    ''' Att.Name.ToUpper, so name matching ignores case.
    ''' </summary>
    Private pAttsInternal As Collection = Nothing

#Region "events"
    ''' <summary>
    ''' Runs the option handler first so the end-value column matches the selected mode before
    ''' anything is shown, then fills the description label for the current row.
    ''' </summary>
    Private Sub F_OOCAttributesFilter_Load(sender As Object, e As EventArgs) Handles Me.Load
        OPT_FilterEinzelwerte_CheckedChanged(Nothing, Nothing)
        refresh_DGV_Properties()
    End Sub
    Public Property OOCObject() As OOCConfigData.OOCObject
        Get
            Return pOOCObject
        End Get
        Set(value As OOCConfigData.OOCObject)
            pOOCObject = value
            pAttsInternal = New Collection
            ' Each setter call rebuilds the filter list from scratch, so any earlier ticks and
            ' values are discarded. Keys are added without a Contains check, so two attributes
            ' whose names differ only in case would collide in the Collection.
            For Each OOCAtt As OOCConfigData.OOCObjectAttribute In OOCObject.OOCAttributeColl(False)
                Dim AttPropFilter As New cAttribute(OOCAtt)
                pAttsInternal.Add(AttPropFilter, AttPropFilter.Key)
            Next
            DGV_Properties.SuspendLayout()
            DGV_Properties.AutoGenerateColumns = False
            DGV_Properties.DataSource = pAttsInternal
            DGV_Properties.ResumeLayout()
            DGV_Properties.Refresh()
        End Set
    End Property
    Public Property OOCObjects() As Collection
        Get
            Return pOOCObjects
        End Get
        Set(value As Collection)
            pOOCObjects = value
            pAttsInternal = New Collection
            ' Merges the attributes of all objects. Objects with no attribute collection or an
            ' empty one are skipped. When several objects share a name (compared
            ' case-insensitively), the first object's attribute supplies type, description and
            ' value list.
            For Each objOOC As OOCConfigData.OOCObject In value
                If objOOC.OOCAttributeColl(False) IsNot Nothing AndAlso objOOC.OOCAttributeColl(False).Count > 0 Then
                    For Each OOCAtt As OOCConfigData.OOCObjectAttribute In objOOC.OOCAttributeColl(False)
                        Dim AttPropFilter As New cAttribute(OOCAtt)
                        If Not pAttsInternal.Contains(AttPropFilter.Key) Then pAttsInternal.Add(AttPropFilter, AttPropFilter.Key)
                    Next
                End If
            Next
            DGV_Properties.SuspendLayout()
            DGV_Properties.AutoGenerateColumns = False
            DGV_Properties.DataSource = pAttsInternal
            DGV_Properties.ResumeLayout()
            DGV_Properties.Refresh()
        End Set
    End Property

#Region "set Location of the Form"
    ''' <summary>
    ''' Centres the form over the AutoCAD window and returns the new top-left corner. Example:
    ''' window at (100,50) with size 1200x800 gives a centre of (700,450); a 400x300 form then lands
    ''' at (500,300). CInt rounds half values to even, so a half-pixel may shift.
    ''' </summary>
    Function setLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As Point
        Dim loc As Point = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAppWindowLocation(AcadWindow)
        Dim siz As Size = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAppWindowSize(AcadWindow)
        loc = Point.Add(loc, New Size(CInt(siz.Width / 2), CInt(siz.Height / 2)))
        loc = Point.Subtract(loc, New Size(CInt(Me.Width / 2), CInt(Me.Height / 2)))
        Me.Location = loc
        Return loc
    End Function
#End Region

    ''' <summary>
    ''' Returns True only when every relevant attribute of the geometry passes its ticked filter and
    ''' at least one ticked filter was actually applied. If both collections are empty it returns
    ''' True; if exactly one of them is empty it returns False.
    ''' </summary>
    Function compareAsFilter(ByRef GeomAttColl As Collection) As Boolean
        Dim res As Boolean = False
        'nicht filtern, wenn leer
        If (GeomAttColl Is Nothing OrElse GeomAttColl.Count = 0) AndAlso (pAttsInternal Is Nothing OrElse pAttsInternal.Count = 0) Then
            res = True
        ElseIf (GeomAttColl Is Nothing OrElse GeomAttColl.Count = 0) AndAlso (pAttsInternal IsNot Nothing AndAlso pAttsInternal.Count <> 0) Then
            'nichts zu vergleichen vorhanden, deshalb nicht selektieren
            res = False
        ElseIf GeomAttColl IsNot Nothing AndAlso GeomAttColl.Count <> 0 AndAlso (pAttsInternal Is Nothing OrElse pAttsInternal.Count = 0) Then
            'können keine Eigenschaften verglichen werden, deshalb nicht selektieren
            res = False
        Else
            ' Starts as True and is only ever lowered. The loop leaves at the first False, so
            ' reaching the end with True means no checked attribute failed.
            res = True
            Dim cntFilters As Integer = 0
            ' Every element of GeomAttColl must be a TORTERIOAttribute.
            For Each Att As TORTERIOAttribute In GeomAttColl
                Dim cAtt As cAttribute = Nothing
                ' Attributes with an empty key and the object-ID key take part in neither matching
                ' nor rejection.
                If Att.Key IsNot Nothing AndAlso Att.Key <> "" AndAlso Att.Key <> "TORTERIOKey_OOCObjectID" Then
                    'ACHTUNG: Es dürfen nur die Attrib.Eigenschaften als Filter beachtet werden, die definiert sind!
                    '           Die anderen aus der GIS-Datenbank werden ausgeblendet.
                    '           Deshalb Filter auf Ausblenden unzulässig!!!!

                    If pAttsInternal.Contains(Att.Name.ToUpper) Then
                        cAtt = pAttsInternal(Att.Name.ToUpper)
                        ' Rows that are known but not ticked leave res unchanged. Only ticked rows
                        ' are counted for the final cntFilters check.
                        If cAtt.PropEval Then
                            cntFilters += 1
                            ' Resolves the stored type name through the runtime, for example
                            ' "System.String". A name such as "System.Integer" does not resolve
                            ' and is mapped to Integer by its ".INTEGER" suffix.
                            Dim utype As Type = System.Type.GetType(cAtt.pPropValType)
                            If utype Is Nothing Then
                                If cAtt.pPropValType.ToUpper.EndsWith(".INTEGER") Then
                                    utype = GetType(Integer)
                                End If
                            End If
                            If utype Is Nothing Then
                                ' For a type that cannot be resolved, a message is logged and the
                                ' filter still counts as applied, but res is left as it was.
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht auswertbarer Datentyp: '" + cAtt.pPropValType + "'", Nothing, CType(255, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                            Else
                                ' Cases are matched on the CLR short name. GetType(Integer).Name
                                ' is "Int32", so the last entry of the integer case repeats Int32.
                                Select Case utype.Name
                                    Case GetType(System.String).Name
                                        Dim sval As String = Att.Value.ToString

                                        ' The stored bounds were upper-cased during validation
                                        ' when this option was set. Upper-casing the value here
                                        ' makes both sides comparable.
                                        If OPT_CaseIgnore.Checked Then
                                            sval = sval.ToUpper
                                        End If
                                        If OPT_FilterEinzelwerte.Checked Then
                                            'einzelwert
                                            If cAtt.pValStr0.Contains("*") OrElse cAtt.pValStr0.Contains("?") Then
                                                ' A bound containing * or ? is used as a Like
                                                ' pattern. For example, "AB*" matches "ABC" and
                                                ' "AB". A malformed pattern raises
                                                ' ArgumentException, which counts as no match.
                                                Try
                                                    res = sval Like cAtt.pValStr0
                                                Catch ex As ArgumentException
                                                    res = False
                                                End Try
                                            Else
                                                ' Range mode is inclusive on both ends, using VB
                                                ' string comparison. For example, "B" lies within
                                                ' "A".."C", and "C" itself also passes.
                                                res = sval = cAtt.pValStr0
                                            End If
                                        Else
                                            'bereich
                                            res = sval >= cAtt.pValStr0 AndAlso Not (sval > cAtt.pValStr1)
                                        End If
                                    Case GetType(System.Int16).Name, GetType(System.Int32).Name, GetType(System.Int64).Name, GetType(Integer).Name
                                        ' An empty attribute value counts as 0. Surrounding blanks
                                        ' and a sign are accepted by Int64.Parse.
                                        Dim ival As Long = If(Att.Value.ToString.Trim = "", 0L, Int64.Parse(Att.Value.ToString))
                                        If OPT_FilterEinzelwerte.Checked Then
                                            'einzelwert
                                            res = ival = cAtt.pValInt0
                                        Else
                                            'bereich
                                            res = ival >= cAtt.pValInt0 AndAlso Not (ival > cAtt.pValInt1)
                                        End If
                                    Case GetType(System.Double).Name
                                        ' Val reads the leading numeric part after commas are
                                        ' turned into dots. "12,5" becomes 12.5, "3.5m" becomes
                                        ' 3.5, and text without a leading number becomes 0. The
                                        ' range is inclusive on both ends.
                                        Dim dval As Double = Val(Att.Value.ToString.Replace(",", "."))
                                        If OPT_FilterEinzelwerte.Checked Then
                                            'einzelwert
                                            res = dval = cAtt.pValDbl0
                                        Else
                                            'bereich
                                            res = dval >= cAtt.pValDbl0 AndAlso dval <= cAtt.pValDbl1
                                        End If
                                    ' Ticked Boolean filters are counted but leave res unchanged,
                                    ' so here they pass every geometry. The pValBool fields are
                                    ' not read in this method.
                                    Case GetType(System.Boolean).Name
                                End Select
                            End If
                        End If
                    Else
                        ' Attributes carrying this prefix are ignored when absent from the filter
                        ' list. Any other attribute unknown to the list rejects the geometry.
                        If Att.Name.ToUpper.StartsWith("OOCSUBOBJ||||") Then
                            'ausblenden des Selektionskriteriums
                        Else
                            res = False
                        End If
                    End If
                    If Not res Then
                        Exit For
                    End If
                End If
            Next
            ' Prevents a match when the geometry only carries attributes that are not ticked. For
            ' example, if NAME is listed but unticked and it is the only attribute present, the
            ' result is False.
            If cntFilters = 0 Then res = False
        End If
        Return res
    End Function
#Region "buttons"
    Private Sub CMD_OK_Click(sender As Object, e As EventArgs) Handles CMD_OK.Click
        If cAttribute.evalFilterInputs(Me, pAttsInternal) Then
            ' Hide rather than close keeps this instance and the parsed pVal fields alive; the
            ' DialogResult ends the modal dialog like the Cancel button's (under Mono, Hide alone
            ' leaves the palettes disabled).
            ' compareAsFilter reads those fields, so it gives meaningful results only after
            ' validation here has succeeded.
            Me.pButtonPressed = 1
            Me.DialogResult = DialogResult.OK
            Me.Hide()
        End If
    End Sub
    Private Sub CMD_Cancel_Click(sender As Object, e As EventArgs) Handles CMD_Cancel.Click
        ' Cancel only records the button. Closing the dialog is left to the button's own
        ' DialogResult.
        Me.pButtonPressed = 2
    End Sub
    Private Sub CMD_Help_Click(sender As Object, e As EventArgs) Handles CMD_Help.Click
        ' The codes 0, 1, 2 and 4 are tested by equality in the ButtonPressed_ properties below.
        Me.pButtonPressed = 4
    End Sub

#Region "private"
    ''' <summary>
    ''' 0 until a button is clicked; then 1 for OK, 2 for Cancel and 4 for Help. Only the last click
    ''' is kept.
    ''' </summary>
    Private pButtonPressed As Byte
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

#End Region
    Private Sub DGV_Properties_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Properties.CellClick
        refresh_DGV_Properties()
    End Sub
    ''' <summary>
    ''' CurrentCellAddress.Y is zero-based while Collection indexes start at 1, hence the +1. Row 0
    ''' shows the first filter. The label shows the type, the value list in parentheses if there is
    ''' one, a blank line, then the description.
    ''' </summary>
    Private Sub refresh_DGV_Properties()
        L_Description.Text = ""
        If pAttsInternal IsNot Nothing AndAlso pAttsInternal.Count > 0 Then
            Dim cAtt As cAttribute = pAttsInternal(DGV_Properties.CurrentCellAddress.Y + 1)
            Dim desc As String = cAtt.pPropValType
            If cAtt.pPropValList.Length > 0 Then
                desc = desc + " (" + cAtt.pPropValList + ")"
            End If
            desc = desc + vbCrLf + vbCrLf + cAtt.PropDescription
            L_Description.Text = desc
        End If
    End Sub
    Private Sub OPT_FilterEinzelwerte_CheckedChanged(sender As Object, e As EventArgs) Handles OPT_FilterEinzelwerte.CheckedChanged
        ' The guard skips the call while no columns exist yet. The end-value column is hidden in
        ' single-value mode because only the start value is compared there.
        If DGV_Properties.ColumnCount > 0 Then
            DGV_Properties.Columns("PropValEnd").Visible = Not OPT_FilterEinzelwerte.Checked
        End If
    End Sub
#End Region
#Region "Klasse cAttribute"
    ''' <summary>
    ''' Die Attributinformationen als Filter
    ''' </summary>
    ''' <remarks></remarks>
    Public Class cAttribute
        ''' <summary>
        ''' Reads Name, ValType, Description and ValList through the type-descriptor indexer. A
        ''' literal backslash-n in the description becomes a line break for the label. The filter
        ''' starts unticked, so it has no effect until the user ticks it.
        ''' </summary>
        Friend Sub New(ByRef OOCAtt As OOCConfigData.OOCObjectAttribute)
            pPropName = CType(OOCAtt, DI.TORTERIOTypeDesc)("Name").ToString
            pPropEval = False
            pPropValType = CType(OOCAtt, DI.TORTERIOTypeDesc)("ValType").ToString
            pPropDescription = CType(OOCAtt, DI.TORTERIOTypeDesc)("Description").ToString.Replace("\n", vbCrLf)
            pPropValList = CType(OOCAtt, DI.TORTERIOTypeDesc)("ValList").ToString
        End Sub
#Region "Properties"
        Private pPropName As String = ""
        Private pPropEval As Boolean = False
        Friend pPropValType As String = ""
        Friend pPropValList As String = ""
        Private pPropValStart As String = ""
        Private pPropValEnd As String = ""
        Private pPropDescription As String = ""
        Public ReadOnly Property PropName() As String
            Get
                Return pPropName
            End Get
        End Property
        Public Property PropEval() As Boolean
            Get
                Return pPropEval
            End Get
            Set(ByVal value As Boolean)
                pPropEval = value
            End Set
        End Property
        Public Property PropValStart() As String
            Get
                Return pPropValStart
            End Get
            Set(ByVal value As String)
                pPropValStart = value
            End Set
        End Property
        Public Property PropValEnd() As String
            Get
                Return pPropValEnd
            End Get
            Set(ByVal value As String)
                pPropValEnd = value
            End Set
        End Property
        Public ReadOnly Property PropDescription() As String
            Get
                Return pPropDescription
            End Get
        End Property
#End Region
#Region "Methods"
        ''' <summary>
        ''' Collection key, and the name form compareAsFilter looks up.
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return pPropName.ToUpper
            End Get
        End Property
        ''' <summary>
        ''' Validates every row and stops at the first one that fails, so at most one error box
        ''' appears. A missing or empty collection counts as valid.
        ''' </summary>
        Shared Function evalFilterInputs(ByRef FormObj As F_OOCAttributesFilter, ByRef AttsInternalColl As Collection) As Boolean
            Dim res As Boolean = True
            'True: alle Einstellungen sind O.K.
            If AttsInternalColl IsNot Nothing AndAlso AttsInternalColl.Count > 0 Then
                For Each cAtt As cAttribute In AttsInternalColl
                    If Not cAtt.evalFilterInputs(FormObj) Then
                        res = False
                        Exit For
                    End If
                Next
            End If
            Return res
        End Function
        ''' <summary>
        ''' Only ticked rows are parsed. For unticked rows, and for types that cannot be resolved,
        ''' the method returns True. Any exception from parsing, such as Int64.Parse(""), is caught
        ''' and reported in the message box as a failure.
        ''' </summary>
        Function evalFilterInputs(ByRef FormObj As F_OOCAttributesFilter) As Boolean
            Dim res As Boolean = True
            Dim Errstr As String = ""
            If pPropEval Then

                Try
                    Dim utype As Type = System.Type.GetType(pPropValType)

                    If utype Is Nothing Then
                        If pPropValType.ToUpper.EndsWith(".INTEGER") Then
                            utype = GetType(Integer)
                        End If
                    End If

                    If utype Is Nothing Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Nicht auswertbarer Datentyp: '" + pPropValType + "'", Nothing, CType(255, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                    Else
                        Select Case utype.Name
                            Case GetType(System.String).Name
                                pValStr0 = pPropValStart.Trim
                                ' The end bound is parsed only in range mode. Otherwise pValStr1,
                                ' pValInt1 and pValDbl1 keep whatever they held before.
                                If FormObj.OPT_FilterBereich.Checked Then
                                    pValStr1 = pPropValEnd.Trim
                                End If
                                If (FormObj.OPT_CaseIgnore.Checked) Then
                                    pValStr0 = pValStr0.ToUpper
                                    pValStr1 = pValStr1.ToUpper
                                End If
                                res = True
                            Case GetType(System.Int16).Name, GetType(System.Int32).Name, GetType(System.Int64).Name, GetType(Integer).Name
                                pValInt0 = Int64.Parse(pPropValStart)
                                If FormObj.OPT_FilterBereich.Checked Then
                                    pValInt1 = Int64.Parse(pPropValEnd.ToString)
                                End If
                            Case GetType(System.Double).Name
                                ' A comma is accepted as the decimal separator: "1,5" parses as
                                ' 1.5. A value such as "1.234,5" becomes "1.234.5" and fails.
                                pValDbl0 = Double.Parse(pPropValStart.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
                                If FormObj.OPT_FilterBereich.Checked Then
                                    pValDbl1 = Double.Parse(pPropValEnd.ToString.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
                                End If
                            Case GetType(System.Boolean).Name
                                ' Only the first character counts: J, Y, T or 1 mean True, and N,
                                ' F or 0 mean False. An empty or unrecognized value fails
                                ' validation.
                                Dim bval As String = pPropValStart.Trim.ToUpper
                                If bval.Length > 0 Then
                                    bval = Microsoft.VisualBasic.Strings.Left(bval, 1)
                                    If bval = "J" OrElse bval = "Y" OrElse bval = "T" OrElse bval = "1" Then
                                        pValBool0 = True
                                    ElseIf bval = "N" OrElse bval = "F" OrElse bval = "0" Then
                                        pValBool0 = False
                                    Else
                                        res = False
                                    End If
                                Else
                                    res = False
                                End If
                                If FormObj.OPT_FilterBereich.Checked Then
                                    bval = pPropValEnd.ToString.Trim.ToUpper
                                    If bval.Length > 0 Then
                                        bval = Microsoft.VisualBasic.Strings.Left(bval, 1)
                                        If bval = "J" OrElse bval = "Y" OrElse bval = "T" OrElse bval = "1" Then
                                            pValBool1 = True
                                        ElseIf bval = "N" OrElse bval = "F" OrElse bval = "0" Then
                                            pValBool1 = False
                                        Else
                                            res = False
                                        End If
                                    Else
                                        res = False
                                    End If
                                End If
                        End Select
                    End If
                Catch ex As Exception
                    Errstr = ex.Message
                    res = False
                End Try
            End If
            If Not res Then
                MsgBox("Fehler Datentyp: Filterwert bei '" + pPropName + "' (Typ: '" + pPropValType + "')" + vbCrLf + Errstr)
            End If

            Return res
        End Function
        'convert to boolean
        Public Shared Function toBoolean(Str As String, RetValEmpty As Boolean) As Boolean
            Dim res As Boolean = RetValEmpty
            Dim Str1 As String = Str.Trim.ToUpper
            If Str1.Length > 0 Then
                Str1 = Microsoft.VisualBasic.Strings.Left(Str1, 1)
                If Str1 = "J" OrElse Str1 = "Y" OrElse Str1 = "T" OrElse Str1 = "1" Then
                    res = True
                ElseIf Str1 = "N" OrElse Str1 = "F" OrElse Str1 = "0" Then
                    res = False
                End If
            End If
            Return res
        End Function

        ''' <summary>
        ''' Typed filter bounds filled by evalFilterInputs and read by compareAsFilter. Index 0 is
        ''' the start or single value and index 1 is the range end.
        ''' </summary>
        Friend pValStr0 As String = ""
        Friend pValStr1 As String = ""
        Friend pValInt0 As Long = 0
        Friend pValInt1 As Long = 0
        Friend pValDbl0 As Double = 0
        Friend pValDbl1 As Double = 0
        Friend pValBool0 As Boolean = True
        Friend pValBool1 As Boolean = True
#End Region
    End Class
#End Region
#Region "PAN_GrossKleinSchreibung"

#End Region
End Class
