''' <summary>
''' Lists objects in a grid bound through DataSource and, when withSelectionOptions is on, selects
''' an entity from a row by passing its OOCHandle value to OOCDocCommands.selEntityByHandle on mouse
''' click. Assigning DataSource binds the data and then sizes its first four columns, so the bound
''' source needs at least four columns. setLocation centres the form over the AutoCAD application
''' window. selectionByRowOnly switches the grid between single full-row selection and multi-cell
''' selection.
''' </summary>
Public Class F_OOCObjectsList

    Private Sub F_OOCObjectsList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.DG_OOCObjects.Refresh()
    End Sub
    Private pWithSelectionOptions As Boolean = False
    Public Property withSelectionOptions() As Boolean
        Get
            withSelectionOptions = pWithSelectionOptions
        End Get
        Set(ByVal value As Boolean)
            pWithSelectionOptions = value
        End Set
    End Property
    Public Function setLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As Point
        Dim myPoint As Point = TORTERIOAcadConn.AcadVersionSpecific.getAppWindowLocation(AcadWindow)
        Dim mySize As Size = TORTERIOAcadConn.AcadVersionSpecific.getAppWindowSize(AcadWindow)
        ' The window's centre is its location plus half its size, and the form's top-left is that
        ' centre minus half the form's size. For example, a window at (100,50) sized 800x600 has
        ' its centre at (500,350), so a 200x100 form lands at (400,300). CInt rounds halves to
        ' even, so 801/2 becomes 400.
        myPoint = System.Drawing.Point.Add(myPoint, New Size(CInt(mySize.Width / 2), CInt(mySize.Height / 2)))
        myPoint = System.Drawing.Point.Subtract(myPoint, New Size(CInt(Me.Width / 2), CInt(Me.Height / 2)))
        Me.Location = myPoint
        Return myPoint
    End Function

    Private Sub DG_OOCObjects_RowSelected(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG_OOCObjects.MouseClick
        If Me.withSelectionOptions Then
            ' HitTest gives RowIndex -1 for the column header or for empty space below the rows,
            ' and the check below skips those clicks.
            Dim myHitTest As DataGridView.HitTestInfo = Me.DG_OOCObjects.HitTest(e.X, e.Y)
            If myHitTest.RowIndex >= 0 Then
                Dim myDGVROw As DataGridViewRow = Me.DG_OOCObjects.Rows(myHitTest.RowIndex)
                If myDGVROw IsNot Nothing Then
                    If myDGVROw.DataBoundItem IsNot Nothing Then
                        ' The implicit cast needs the bound rows to be DataRowView items, as a
                        ' DataTable or DataView source gives. Any other source makes the cast
                        ' fail.
                        Dim myDRV As DataRowView = myDGVROw.DataBoundItem
                        Dim myDR As DataRow = myDRV.Row
                        ' The bound data must have an OOCHandle column. A DBNull value turns into
                        ' an empty string here and is then skipped by the blank check.
                        Dim myHandle As String = myDR.Item("OOCHandle").ToString
                        If Not String.IsNullOrWhiteSpace(myHandle) Then
                            OOCDocCommands.selEntityByHandle(myHandle)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Property selectionByRowOnly As Boolean
        Get
            ' The getter reads only MultiSelect, so it does not reflect a SelectionMode that was
            ' set some other way.
            Return Not DG_OOCObjects.MultiSelect
        End Get
        Set(value As Boolean)
            If value Then
                DG_OOCObjects.MultiSelect = False
                DG_OOCObjects.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Else
                DG_OOCObjects.MultiSelect = True
                DG_OOCObjects.SelectionMode = DataGridViewSelectionMode.CellSelect
            End If
        End Set
    End Property

    Public Property DataSource() As Object
        Get
            Return DG_OOCObjects.DataSource
        End Get
        Set(ByVal value As Object)
            Me.DG_OOCObjects.SuspendLayout()
            Me.DG_OOCObjects.AutoGenerateColumns = True
            Me.DG_OOCObjects.DataSource = value
            ' Fill weights are relative: 20, 80, 20 and 80 sum to 200, so the first and third
            ' columns each get 10% of the filled width and the second and fourth 40%.
            Me.DG_OOCObjects.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.DG_OOCObjects.Columns(0).FillWeight = 20
            Me.DG_OOCObjects.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.DG_OOCObjects.Columns(1).FillWeight = 80
            Me.DG_OOCObjects.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.DG_OOCObjects.Columns(2).FillWeight = 20
            Me.DG_OOCObjects.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.DG_OOCObjects.Columns(3).FillWeight = 80
            Me.DG_OOCObjects.ResumeLayout()
            Me.DG_OOCObjects.Refresh()
        End Set
    End Property
End Class
