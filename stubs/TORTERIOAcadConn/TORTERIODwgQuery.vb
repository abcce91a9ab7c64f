' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: query objects of other drawings into the current one (TORTERIODwgQuery). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' A small dialog lists the drawings to query (taken from a folder and/or added by the user); on OK the model space
    ''' objects of these drawings on the matching layers are copied into the model space of the document.
    ''' </summary>
    Public Class TORTERIODwgQuery

        Private pForm As Form
        Private pList As ListBox

        ''' <summary>
        ''' Queries drawings into the document and returns the number of copied objects (0 when cancelled).
        ''' Folder: drawings listed at the start (with IncludeSubFolders also of its subfolders); LayerFilter: wildcards ("" = all);
        ''' without ShowForm all listed drawings are queried without asking; OnlyInCurrentView takes only objects crossing the
        ''' current view; ZoomExtents zooms to the drawing afterwards.
        ''' </summary>
        Public Function showDialog(ByRef AcadDoc As Document, ByVal Folder As String, ByVal LayerFilter As String, ByVal ShowForm As Boolean,
                                   ByVal IncludeSubFolders As Boolean, ByVal OnlyInCurrentView As Boolean, ByVal ZoomExtents As Boolean) As Integer
            If AcadDoc Is Nothing Then Return 0
            Dim files As New List(Of String)
            If Not String.IsNullOrEmpty(Folder) AndAlso IO.Directory.Exists(Folder) Then
                files.AddRange(IO.Directory.GetFiles(Folder, "*.dwg", If(IncludeSubFolders, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly)))
            End If
            Dim own As String = AcadDoc.Database.Filename
            files.RemoveAll(Function(f) Not String.IsNullOrEmpty(own) AndAlso String.Equals(IO.Path.GetFullPath(f), IO.Path.GetFullPath(own), StringComparison.OrdinalIgnoreCase))

            If ShowForm Then
                buildForm(files, If(String.IsNullOrEmpty(Folder), If(String.IsNullOrEmpty(own), "", IO.Path.GetDirectoryName(own)), Folder))
                If AcApp.ShowModalDialog(pForm) <> DialogResult.OK Then Return 0
                files = pList.Items.Cast(Of String).ToList()
            End If
            If files.Count = 0 Then Return 0

            Dim window As Extents3d? = Nothing
            If OnlyInCurrentView Then
                Dim c As Point3d, w As Double, h As Double
                TORTERIOAcBPoly.currentView(c, w, h)
                window = New Extents3d(New Point3d(c.X - w / 2, c.Y - h / 2, -1.0E+300), New Point3d(c.X + w / 2, c.Y + h / 2, 1.0E+300))
            End If

            Dim total As Integer = 0
            Using lk As DocumentLock = AcadDoc.LockDocument()
                Dim destMs As ObjectId = TORTERIOAcTools.getModelSpaceID(AcadDoc.Database)
                For Each f As String In files
                    Try
                        total += queryOne(f, AcadDoc.Database, destMs, LayerFilter, window)
                    Catch ex As System.Exception
                        TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage der Zeichnung '" & f & "'", ex)
                    End Try
                Next
            End Using
            If ZoomExtents AndAlso total > 0 Then TORTERIOAcConn.AcadAppCOM.ZoomExtents()
            Return total
        End Function

        Private Function queryOne(ByVal FileName As String, ByVal DestDB As Database, ByVal DestSpace As ObjectId, ByVal LayerFilter As String, ByVal Window As Extents3d?) As Integer
            Using srcDb As New Database(False, True)
                srcDb.ReadDwgFile(FileName, IO.FileShare.Read, True, "")
                Dim ids As New ObjectIdCollection()
                Using tr As Transaction = srcDb.TransactionManager.StartTransaction()
                    For Each id As ObjectId In TORTERIOAcTools.getModelSpace(tr, srcDb, OpenMode.ForRead)
                        If id.IsErased Then Continue For
                        Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                        If ent Is Nothing Then Continue For
                        If Not String.IsNullOrEmpty(LayerFilter) AndAlso Not TORTERIOAcTools.wcMatch(ent.Layer, LayerFilter) Then Continue For
                        If Window.HasValue Then
                            Dim e As Extents3d = ent.GeometricExtents
                            Dim w As Extents3d = Window.Value
                            If e.MaxPoint.X < w.MinPoint.X OrElse e.MinPoint.X > w.MaxPoint.X OrElse e.MaxPoint.Y < w.MinPoint.Y OrElse e.MinPoint.Y > w.MaxPoint.Y Then Continue For
                        End If
                        ids.Add(id)
                    Next
                    tr.Commit()
                End Using
                If ids.Count = 0 Then Return 0
                srcDb.WblockCloneObjects(ids, DestSpace, New IdMapping(), DuplicateRecordCloning.Ignore, False)
                Return ids.Count
            End Using
        End Function

        Private Sub buildForm(ByVal Files As List(Of String), ByVal StartFolder As String)
            pForm = New Form With {.Text = "Zeichnungen abfragen", .Width = 560, .Height = 380, .StartPosition = FormStartPosition.CenterScreen,
                                   .FormBorderStyle = FormBorderStyle.SizableToolWindow, .MinimizeBox = False, .MaximizeBox = False}
            pList = New ListBox With {.Left = 10, .Top = 10, .Width = 420, .Height = 310, .SelectionMode = SelectionMode.MultiExtended,
                                      .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
            For Each f In Files
                pList.Items.Add(f)
            Next
            Dim bAdd As New Button With {.Text = "Hinzufügen...", .Left = 440, .Top = 10, .Width = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            Dim bRemove As New Button With {.Text = "Entfernen", .Left = 440, .Top = 40, .Width = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            Dim bOK As New Button With {.Text = "Abfragen", .Left = 440, .Top = 260, .Width = 100, .DialogResult = DialogResult.OK, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            Dim bCancel As New Button With {.Text = "Abbrechen", .Left = 440, .Top = 290, .Width = 100, .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            AddHandler bAdd.Click,
                Sub(s, e)
                    Using ofd As New OpenFileDialog With {.Filter = "Zeichnungen (*.dwg)|*.dwg", .Multiselect = True, .InitialDirectory = If(StartFolder, "")}
                        If ofd.ShowDialog(pForm) = DialogResult.OK Then
                            For Each f In ofd.FileNames
                                If Not pList.Items.Contains(f) Then pList.Items.Add(f)
                            Next
                        End If
                    End Using
                End Sub
            AddHandler bRemove.Click,
                Sub(s, e)
                    For Each item In pList.SelectedItems.Cast(Of Object).ToList()
                        pList.Items.Remove(item)
                    Next
                End Sub
            pForm.Controls.AddRange(New Control() {pList, bAdd, bRemove, bOK, bCancel})
            pForm.AcceptButton = bOK
            pForm.CancelButton = bCancel
        End Sub

        Public Sub myFinalize()
            If pForm IsNot Nothing Then
                pForm.Dispose()
                pForm = Nothing
            End If
            pList = Nothing
        End Sub

    End Class

End Namespace
