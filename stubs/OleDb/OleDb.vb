' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement and
' Jet, a Windows DLL, cannot back here. It holds only the members that src/P2P calls and hands
' the work on to SQLite through Mono.Data.Sqlite. App.vbproj compiles it into P2P.exe where
' $(OS) is not Windows_NT; on Windows the real provider serves.
Namespace System.Data.OleDb
    Public Class OleDbConnection
        Private ReadOnly Sqlite As New Mono.Data.Sqlite.SqliteConnection

        ' Opens the file that Data Source names; like Jet, a missing file is an error.
        Public WriteOnly Property ConnectionString As String
            Set(ByVal value As String)
                Dim jet As New Common.DbConnectionStringBuilder
                jet.ConnectionString = value
                Dim builder As New Mono.Data.Sqlite.SqliteConnectionStringBuilder
                builder.DataSource = jet("Data Source")
                builder.FailIfMissing = True
                Sqlite.ConnectionString = builder.ConnectionString
            End Set
        End Property

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(Sqlite.CreateCommand())
        End Function
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Sqlite As Mono.Data.Sqlite.SqliteCommand

        Friend Sub New(ByVal command As Mono.Data.Sqlite.SqliteCommand)
            Sqlite = command
        End Sub

        ' Jet reads the text up to the first NUL character, and knows "DELETE * FROM table".
        Public WriteOnly Property CommandText As String
            Set(ByVal value As String)
                Dim nul As Integer = value.IndexOf(ChrW(0))
                If nul >= 0 Then value = value.Substring(0, nul)
                Sqlite.CommandText = Text.RegularExpressions.Regex.Replace(value, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", Text.RegularExpressions.RegexOptions.IgnoreCase)
            End Set
        End Property

        ' "?" parameters are bound by their position.
        Public ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return New OleDbParameterCollection(Sqlite.Parameters)
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Sqlite.ExecuteNonQuery()
        End Function
    End Class

    ' Like Jet, it binds parameters by their order and ignores their names, so that several may
    ' share the name "?".
    Public Class OleDbParameterCollection
        Private ReadOnly Sqlite As Mono.Data.Sqlite.SqliteParameterCollection

        Friend Sub New(ByVal parameters As Mono.Data.Sqlite.SqliteParameterCollection)
            Sqlite = parameters
        End Sub

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Sqlite.Add(New Mono.Data.Sqlite.SqliteParameter With {.Value = value})
        End Sub

        Public Sub Clear()
            Sqlite.Clear()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return New Mono.Data.Sqlite.SqliteDataAdapter(SelectCommand.Sqlite).Fill(dataSet, srcTable)
        End Function
    End Class
End Namespace
