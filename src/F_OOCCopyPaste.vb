' Collects the options for pasting selected objects into another drawing. Load fills the
' destination list with the other open documents and restores the template path and the three trim
' checkboxes from My.Settings. Checkbox clicks write back to the settings once loading has
' finished, and OK saves them. The caller sets ObjectsSelected, can centre the form with
' setLocation, and then reads DestDoc, TemplateFileName and the Clip flags. Destination index 0
' yields no document.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Windows

Public Class F_OOCCopyPaste
    ''' <summary>
    ''' Stays True until Load has applied the saved settings, so the click handlers do not write
    ''' back while the form is being filled.
    ''' </summary>
    Private tLoadingInProgress As Boolean = True
    Private tObjIDs As ObjectIdCollection = Nothing
    '
    Private Sub F_OOCCopyPaste_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tDocs As DocumentCollection = TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOLL
        For Each tDoc As Document In tDocs
            ' A document is listed only if both its name and its database filename differ from the
            ' current document's.
            If tDoc.Name <> TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name Then
                If tDoc.Database.Filename <> TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Database.Filename Then
                    ' The "Name (Filename)" format is parsed back into its two parts by DestDoc.
                    COMB_PasteDestination.Items.Add(tDoc.Name & " (" & tDoc.Database.Filename & ")")
                End If
            End If
        Next
        '
        If My.Settings.OOCExchange_ExportTemplateFullFileName.Length > 0 Then
            If FileIO.FileSystem.FileExists(My.Settings.OOCExchange_ExportTemplateFullFileName) Then
                TXT_PasteTemplateFullFileName.Text = My.Settings.OOCExchange_ExportTemplateFullFileName
            End If
        End If
        '
        COMB_PasteDestination.SelectedIndex = 0
        CHK_GeomTrim_Polygon.Checked = My.Settings.OOCExchange_ExportTrimPolygons
        CHK_GeomTrim_Lines.Checked = My.Settings.OOCExchange_ExportTrimLines
        CHK_GeomTrim_Points.Checked = My.Settings.OOCExchange_ExportTrimPoints
        tLoadingInProgress = False
    End Sub
    '
    Private Sub COMB_PasteDestination_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles COMB_PasteDestination.SelectedIndexChanged
        ' The template path applies only to index 0, the entry DestDoc treats as new drawings.
        TXT_PasteTemplateFullFileName.Enabled = (COMB_PasteDestination.SelectedIndex = 0)
    End Sub
    '
    Private Sub CHK_GeomTrim_Polygon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_GeomTrim_Polygon.Click
        If Not tLoadingInProgress Then
            My.Settings.OOCExchange_ExportTrimPolygons = CHK_GeomTrim_Polygon.Checked
        End If
    End Sub
    '
    Private Sub CHK_GeomTrim_Lines_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_GeomTrim_Lines.Click
        If Not tLoadingInProgress Then
            My.Settings.OOCExchange_ExportTrimLines = CHK_GeomTrim_Lines.Checked
        End If
    End Sub
    '
    Private Sub CHK_GeomTrim_Points_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_GeomTrim_Points.Click
        If Not tLoadingInProgress Then
            My.Settings.OOCExchange_ExportTrimPoints = CHK_GeomTrim_Points.Checked
        End If
    End Sub
    '
    Private Sub CMD_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CMD_OK.Click
        ' The path is stored only if it is non-empty after trimming and the file exists. Save runs
        ' in every case, so the trim flags written by the click handlers are persisted too.
        Dim tTFN As String = TXT_PasteTemplateFullFileName.Text.Trim
        If tTFN.Length > 0 Then
            If FileIO.FileSystem.FileExists(tTFN) Then
                My.Settings.OOCExchange_ExportTemplateFullFileName = tTFN
            End If
        End If
        My.Settings.Save()
    End Sub
    '
    Public Function setLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As Point
        Dim tFormPosition As Point
        '
        Dim tP As Point = TORTERIOAcadConn.AcadVersionSpecific.getAppWindowLocation(AcadWindow)
        Dim tS As Size = TORTERIOAcadConn.AcadVersionSpecific.getAppWindowSize(AcadWindow)
        ' Centres the form over the AutoCAD window. For example, a window at (100,50) sized
        ' 1600x900 has its centre at (900,500); a 400x300 form then lands at (700,350).
        tP = Point.Add(tP, New Size(CInt(tS.Width / 2), CInt(tS.Height / 2)))
        tP = Point.Subtract(tP, New Size(CInt(Me.Width / 2), CInt(Me.Height / 2)))
        Me.Location = tP
        tFormPosition = tP
        '
        Return tFormPosition
    End Function
    '
    Public Property ObjectsSelected() As ObjectIdCollection
        Get
            Return tObjIDs
        End Get
        Set(ByVal value As ObjectIdCollection)
            tObjIDs = value
            If tObjIDs Is Nothing Then
                L_ObjCountDisplay.Text = "0 Bereichsgrenzen gewählt"
            Else
                L_ObjCountDisplay.Text = tObjIDs.Count.ToString & " Bereichsgrenzen gewählt"
            End If
            ' A Nothing or empty collection both produce a "0 " prefix. That forces the
            ' new-drawing entry and locks the list.
            If L_ObjCountDisplay.Text.StartsWith("0 ") Then
                COMB_PasteDestination.SelectedIndex = 0
                COMB_PasteDestination.Enabled = False
            End If
        End Set
    End Property
    '
    Public ReadOnly Property DestDoc() As Document
        Get
            Dim tACDoc As Document = Nothing
            If COMB_PasteDestination.SelectedIndex = 0 Then
                ' neue Zeichnungen
            Else
                ' Splits the selected text at "(" to recover the document name, and takes the text
                ' between the parentheses as the filename. A document must match both parts to be
                ' returned.
                Dim tDocName As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(COMB_PasteDestination.Text, 0, "(").Trim
                Dim tDocFNm As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(COMB_PasteDestination.Text, 0, "(", ")", False).Trim
                Dim tDocs As DocumentCollection = TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOLL
                For Each tDoc As Document In tDocs
                    If tDoc.Name = tDocName Then
                        If tDoc.Database.Filename = tDocFNm Then
                            tACDoc = tDoc
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Returns Nothing for index 0 or when no open document matches, for example if it was
            ' closed after Load.
            Return tACDoc
        End Get
    End Property
    '
    Public ReadOnly Property TemplateFileName() As String
        Get
            ' Returns the untrimmed text without checking that the file exists, unlike the OK
            ' handler.
            Return TXT_PasteTemplateFullFileName.Text
        End Get
    End Property
    '
    Public ReadOnly Property ClipPolygons() As Boolean
        Get
            Return CHK_GeomTrim_Polygon.Checked
        End Get
    End Property
    '
    Public ReadOnly Property ClipArcs() As Boolean
        Get
            ' Reports the checkbox labelled for lines.
            Return CHK_GeomTrim_Lines.Checked
        End Get
    End Property
    '
    Public ReadOnly Property ClipPoints() As Boolean
        Get
            Return CHK_GeomTrim_Points.Checked
        End Get
    End Property
End Class
