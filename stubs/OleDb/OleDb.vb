' Stand-in for System.Data.OleDb with the Jet provider (Microsoft.Jet.OLEDB.4.0), which Mono lacks.
' It hands the SQL on to SQLite through Mono.Data.Sqlite: the .mdb that the Data Source names is an
' SQLite database file. Only the members that the plug-in calls are here.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class OleDbConnection
    Implements IDisposable

    Private ReadOnly connection As New SqliteConnection()

    Public Property ConnectionString As String

    Public Function CreateCommand() As OleDbCommand
        Return New OleDbCommand(connection.CreateCommand())
    End Function

    ''' <summary>Opens the Data Source; like Jet, it fails when the file is missing.</summary>
    Public Sub Open()
        Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
        If Not CStr(builder("Provider")).StartsWith("Microsoft.Jet.OLEDB.", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("The provider is not registered: " & CStr(builder("Provider")))
        End If
        Dim dataSource = CStr(builder("Data Source"))
        If Not IO.File.Exists(dataSource) Then Throw New IO.FileNotFoundException("Could not find file '" & dataSource & "'.")
        connection.ConnectionString = "Data Source=" & dataSource
        connection.Open()
    End Sub

    Public Sub Close()
        connection.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        connection.Dispose()
    End Sub
End Class

Public Class OleDbCommand
    Implements IDisposable

    Private ReadOnly command As SqliteCommand

    Friend Sub New(command As SqliteCommand)
        Me.command = command
    End Sub

    Public Property CommandText As String
        Get
            Return command.CommandText
        End Get
        Set(value As String)
            command.CommandText = value
        End Set
    End Property

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(command.ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        command.Dispose()
    End Sub
End Class

Public Class OleDbDataReader
    Private ReadOnly reader As SqliteDataReader

    Friend Sub New(reader As SqliteDataReader)
        Me.reader = reader
    End Sub

    Public Function Read() As Boolean
        Return reader.Read()
    End Function

    Default Public ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return reader(ordinal)
        End Get
    End Property
End Class
