' Stand-in for SQL Server Compact (System.Data.SqlServerCe), the PDA's database engine, which
' can't be had here. It holds only the members that Module1.vb calls and hands the SQL, as written,
' on to SQLite through Mono.Data.Sqlite: the .sdf file named by "Data source" is a SQLite database
' (made from src/EmpresaFire.sql). Its password is not used: the SQLite file is not encrypted.

Public Class SqlCeConnection
    Friend ReadOnly Conexion As SqliteConnection

    Public Sub New(ByVal connectionString As String)
        Dim cadena As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
        ' SQL Server Compact takes a backslash as the folder separator, and its Open makes no missing file.
        Dim fichero As String = CStr(cadena("Data source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
        Conexion = New SqliteConnection(New SqliteConnectionStringBuilder() With {.DataSource = fichero, .FailIfMissing = True}.ConnectionString)
    End Sub

    Public Sub Open()
        Conexion.Open()
    End Sub

    Public Sub Close()
        Conexion.Close()
    End Sub
End Class

Public Class SqlCeCommand
    Private ReadOnly Comando As SqliteCommand

    Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
        Comando = New SqliteCommand(commandText, connection.Conexion)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Comando.ExecuteNonQuery()
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(Comando.ExecuteReader())
    End Function

    Public Sub Dispose()
        Comando.Dispose()
    End Sub
End Class

Public Class SqlCeDataReader
    Private ReadOnly Lector As SqliteDataReader

    Friend Sub New(ByVal lector As SqliteDataReader)
        Me.Lector = lector
    End Sub

    Public ReadOnly Property FieldCount As Integer
        Get
            Return Lector.FieldCount
        End Get
    End Property

    Public Function Read() As Boolean
        Return Lector.Read()
    End Function

    Public Function GetValues(ByVal values() As Object) As Integer
        Return Lector.GetValues(values)
    End Function

    Public Sub Close()
        Lector.Close()
    End Sub
End Class
