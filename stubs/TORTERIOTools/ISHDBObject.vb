' Stand-in for the maker's database connection object ISHDBObject (used bare from TORTERIO.OOC): an open SQLite database through Mono.Data.Sqlite. Not the real product.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace TORTERIO

    ''' <summary>
    ''' An open connection to one SQLite file. Parameters of the queries are bound as @p0, @p1, ...
    ''' in the order given.
    ''' </summary>
    Public Class ISHDBObject

        Private ReadOnly pFileName As String
        Private ReadOnly pConnStr As String
        Private pConn As SqliteConnection
        Private ReadOnly pLock As New Object

        ''' <summary>Opens the SQLite file (it must exist).</summary>
        Public Sub New(ByVal FileName As String)
            If String.IsNullOrEmpty(FileName) Then Throw New ArgumentException("FileName")
            pFileName = Path.GetFullPath(FileName)
            If Not File.Exists(pFileName) Then Throw New FileNotFoundException("Datenbank nicht gefunden", pFileName)
            pConnStr = "Data Source=" & pFileName & ";Version=3;"
            pConn = New SqliteConnection(pConnStr)
            pConn.Open()
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return pConnStr
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return pFileName
            End Get
        End Property

        Private Function NewCommand(sql As String, params() As Object) As SqliteCommand
            If pConn Is Nothing Then Throw New InvalidOperationException("Verbindung ist geschlossen: " & pFileName)
            Dim cmd As New SqliteCommand(sql, pConn)
            If params IsNot Nothing Then
                For i As Integer = 0 To params.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString, If(params(i), DBNull.Value))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>The rows of a query as a DataTable.</summary>
        Public Function GetDataTable(ByVal sql As String, ByVal ParamArray params() As Object) As DataTable
            SyncLock pLock
                Using cmd As SqliteCommand = NewCommand(sql, params)
                    Using da As New SqliteDataAdapter(cmd)
                        Dim dt As New DataTable
                        da.Fill(dt)
                        Return dt
                    End Using
                End Using
            End SyncLock
        End Function

        ''' <summary>Runs a statement; returns the number of rows changed.</summary>
        Public Function Execute(ByVal sql As String, ByVal ParamArray params() As Object) As Integer
            SyncLock pLock
                Using cmd As SqliteCommand = NewCommand(sql, params)
                    Return cmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Function

        ''' <summary>First column of the first row (Nothing when there is no row).</summary>
        Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray params() As Object) As Object
            SyncLock pLock
                Using cmd As SqliteCommand = NewCommand(sql, params)
                    Return cmd.ExecuteScalar()
                End Using
            End SyncLock
        End Function

        Public Sub Close()
            SyncLock pLock
                If pConn IsNot Nothing Then
                    pConn.Close()
                    pConn.Dispose()
                    pConn = Nothing
                End If
            End SyncLock
        End Sub

    End Class

End Namespace
