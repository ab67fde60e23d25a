' Stand-in for the Access database engine behind System.Data.OleDb (Microsoft.ACE.OLEDB), which
' this machine lacks. It hands the work on to SQLite (Mono.Data.Sqlite): the connection string's
' Data Source is the database file; "EXECUTE name" runs the saved query of that name, kept in the
' file's SavedQueries table as Access keeps saved queries inside the .accdb, with the parameters
' bound by position (?1, ?2, ...) in the order they were added; other command text runs as given.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        [Date] = 7
        [Boolean] = 11
        [Char] = 129
    End Enum

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Size As Integer
        Public Property Value As Object
    End Class

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        ''' <summary>
        ''' Only the Data Source key is read; Provider and all other keys are ignored, whereas the
        ''' real class passes them to the OLE DB provider.
        ''' </summary>
        Public Sub New(ByVal strConnectionString As String)
            Dim strFile As String = ""
            For Each strPart As String In If(strConnectionString, "").Split(";"c)
                Dim arrKeyValue() As String = strPart.Split("="c)
                If arrKeyValue(0).Trim().ToLower() = "data source" Then strFile = arrKeyValue(1).Trim().Replace("\", "/")
            Next
            Sqlite = New SqliteConnection("Data Source=" & strFile & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        ''' <summary>
        ''' This is a plain list, unlike the real OleDbParameterCollection, and Prepare reads only
        ''' each parameter's Value, never its OleDbType or Size.
        ''' </summary>
        Public ReadOnly Property Parameters As New List(Of OleDbParameter)

        Private Function Prepare() As SqliteCommand
            Dim cmd As SqliteCommand = Connection.Sqlite.CreateCommand()
            cmd.CommandText = CommandText
            If CommandText.ToUpper().StartsWith("EXECUTE ") Then
                Dim strQuery As String = CommandText.Substring(8).Trim()
                cmd.CommandText = "SELECT Query_Sql FROM SavedQueries WHERE Query_Name = ?1"
                cmd.Parameters.Add(New SqliteParameter("1", strQuery))
                Dim objSql As Object = cmd.ExecuteScalar()
                If objSql Is Nothing Then Throw New DataException("The saved query '" & strQuery & "' was not found.")
                cmd.CommandText = CStr(objSql)
            End If
            cmd.Parameters.Clear()
            For i As Integer = 0 To Parameters.Count - 1
                cmd.Parameters.Add(New SqliteParameter(CStr(i + 1), Parameters(i).Value))
            Next
            Return cmd
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepare().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepare().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly objReader As SqliteDataReader

        Friend Sub New(ByVal objSqliteReader As SqliteDataReader)
            objReader = objSqliteReader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return objReader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return objReader.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal strName As String) As Object
            Get
                Return objReader(strName)
            End Get
        End Property

        Public Function Read() As Boolean
            Return objReader.Read()
        End Function

        Public Sub Close()
            objReader.Close()
        End Sub
    End Class
End Namespace
