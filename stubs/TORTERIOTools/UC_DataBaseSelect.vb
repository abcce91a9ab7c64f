' Stand-in for the maker's helper library TORTERIO.TORTERIOTools: database file chooser control (UC_DataBaseSelect). Not the real product.
Imports System.IO

Namespace TORTERIO.TORTERIOTools

    ''' <summary>
    ''' A caption label, a text box with the database file and a "..." button that opens a file
    ''' dialog. Only SQLite files (.sqlite) can be opened; Access (.mdb) cannot be had here.
    ''' </summary>
    Public Class UC_DataBaseSelect
        Inherits UserControl

        Private ReadOnly LBL_Caption As New Label
        Private ReadOnly TXT_FileName As New TextBox
        Private ReadOnly CMD_Browse As New Button

        Public Sub New()
            LBL_Caption.AutoSize = True
            LBL_Caption.Dock = DockStyle.Top
            LBL_Caption.Text = "Select Database"
            CMD_Browse.Text = "..."
            CMD_Browse.Width = 32
            CMD_Browse.Dock = DockStyle.Right
            TXT_FileName.Dock = DockStyle.Fill
            Dim row As New Panel With {.Dock = DockStyle.Top, .Height = TXT_FileName.PreferredHeight + 4}
            row.Controls.Add(TXT_FileName)
            row.Controls.Add(CMD_Browse)
            Me.Controls.Add(row)
            Me.Controls.Add(LBL_Caption)
            AddHandler CMD_Browse.Click, AddressOf CMD_Browse_Click
        End Sub

        Public Property Caption As String
            Get
                Return LBL_Caption.Text
            End Get
            Set(value As String)
                LBL_Caption.Text = value
            End Set
        End Property

        Public Property CaptionShow As Boolean
            Get
                Return LBL_Caption.Visible
            End Get
            Set(value As Boolean)
                LBL_Caption.Visible = value
            End Set
        End Property

        Private Shared Function IsAccess(f As String) As Boolean
            Dim ext As String = Path.GetExtension(If(f, "")).ToLowerInvariant
            Return ext = ".mdb" OrElse ext = ".accdb"
        End Function

        Private Shared Function IsSQLite(f As String) As Boolean
            Return Path.GetExtension(If(f, "")).ToLowerInvariant = ".sqlite"
        End Function

        ''' <summary>The chosen file when it is an Access file, else "". Setting it puts it in the text box.</summary>
        Public Property AccessFullFileName As String
            Get
                Return If(IsAccess(TXT_FileName.Text), TXT_FileName.Text, "")
            End Get
            Set(value As String)
                If Not String.IsNullOrEmpty(value) OrElse IsAccess(TXT_FileName.Text) Then TXT_FileName.Text = If(value, "")
            End Set
        End Property

        ''' <summary>The chosen file when it is a SQLite file, else "". Setting it puts it in the text box.</summary>
        Public Property SQLiteFullFileName As String
            Get
                Return If(IsSQLite(TXT_FileName.Text), TXT_FileName.Text, "")
            End Get
            Set(value As String)
                If Not String.IsNullOrEmpty(value) OrElse IsSQLite(TXT_FileName.Text) Then TXT_FileName.Text = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' Connection string of the chosen file ("Data Source=...;"); "" without a file. Setting
        ''' it takes the file from its Data Source part.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Dim f As String = TXT_FileName.Text.Trim
                If f.Length = 0 Then Return ""
                If IsAccess(f) Then Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.GetFullPath(f) & ";"
                Return "Data Source=" & Path.GetFullPath(f) & ";Version=3;"
            End Get
            Set(value As String)
                Dim f As String = ""
                For Each part As String In If(value, "").Split(";"c)
                    Dim kv() As String = part.Split(New Char() {"="c}, 2)
                    If kv.Length = 2 AndAlso kv(0).Trim.Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then f = kv(1).Trim
                Next
                TXT_FileName.Text = f
            End Set
        End Property

        ''' <summary>
        ''' Opens the database file FullFileName (the chosen file when empty). Nothing, with a
        ''' message, when the file is missing, is an Access file or is no .sqlite file.
        ''' </summary>
        Public Function GetNewConnection(Optional ByVal FullFileName As String = "") As ISHDBObject
            Dim f As String = If(String.IsNullOrEmpty(FullFileName), TXT_FileName.Text.Trim, FullFileName)
            If String.IsNullOrEmpty(f) Then
                TORTERIOMessaging.MessageAdd2("Keine Datenbank angegeben", Nothing, TORTERIOMessaging.MsgTypes.Err)
                Return Nothing
            End If
            If Not File.Exists(f) Then
                TORTERIOMessaging.MessageAdd2("Datenbank nicht gefunden: '" & f & "'", Nothing, TORTERIOMessaging.MsgTypes.Err)
                Return Nothing
            End If
            If IsAccess(f) Then
                TORTERIOMessaging.MessageAdd2("Microsoft-Access-Datenbanken werden nicht unterstützt: '" & f & "'", Nothing, TORTERIOMessaging.MsgTypes.Err)
                Return Nothing
            End If
            If Not IsSQLite(f) Then
                TORTERIOMessaging.MessageAdd2("Keine SQLite-Datenbank (.sqlite): '" & f & "'", Nothing, TORTERIOMessaging.MsgTypes.Err)
                Return Nothing
            End If
            Try
                Return New ISHDBObject(f)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Datenbank konnte nicht geöffnet werden: '" & f & "'", ex, TORTERIOMessaging.MsgTypes.Err)
                Return Nothing
            End Try
        End Function

        Private Sub CMD_Browse_Click(sender As Object, e As EventArgs)
            Using dlg As New OpenFileDialog
                dlg.Filter = "SQLite-Datenbank (*.sqlite)|*.sqlite|Access-Datenbank (*.mdb)|*.mdb|Alle Dateien (*.*)|*.*"
                dlg.CheckFileExists = True
                If TXT_FileName.Text.Length > 0 Then
                    Try
                        dlg.InitialDirectory = Path.GetDirectoryName(Path.GetFullPath(TXT_FileName.Text))
                        dlg.FileName = Path.GetFileName(TXT_FileName.Text)
                    Catch
                    End Try
                End If
                If dlg.ShowDialog(Me) = DialogResult.OK Then TXT_FileName.Text = dlg.FileName
            End Using
        End Sub

    End Class

End Namespace
