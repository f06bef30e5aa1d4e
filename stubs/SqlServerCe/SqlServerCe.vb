' Stand-in for Microsoft SQL Server Compact 3.5 and 4.0 (System.Data.SqlServerCe.dll), an embedded
' Windows database engine that no package registry serves. It holds only the members that gsqlcmd
' calls, directly or through DbSqlCeHelper's reflection: the provider factory's Instance and
' CreateConnection (gsqlcmd's App.config registers it under the invariant names
' "System.Data.SqlServerCe.3.5" and "System.Data.SqlServerCe.4.0"), the connection's
' ConnectionString, Open and CreateCommand, the command's CommandText, SqlCeException.NativeError
' (read by DbSqlException), and SqlCeEngine's New(connectionString), CreateDatabase, Compact,
' Repair, Shrink, Upgrade and Dispose (called by name).
' An .sdf file here is an SQLite database: the work is handed to Microsoft.Data.Sqlite on the
' system's SQLite library. SQL runs in SQLite's dialect, except that a column declared
' "<type> IDENTITY(seed, step)" becomes an INTEGER column that numbers itself when it is the key,
' and N'...' string literals (which gsqlcmd writes for /Set values) become '...'.
' Only "Data Source" is taken from the connection string; the other SQL Server Compact keywords
' (Password, Max Database Size, Mode, ...) are accepted and not used.

Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' The provider factory. DbProviderFactories reads the Shared Instance field.
    ''' </summary>
    Public NotInheritable Class SqlCeProviderFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New SqlCeProviderFactory

        Private Sub New()
        End Sub

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlCeConnection
        End Function

    End Class

    ''' <summary>
    ''' A SQL Server Compact error. NativeError carries the engine's error number, e.g. 25046 for a
    ''' database file that cannot be found.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SqlCeException
        Inherits DbException

        Friend Const DatabaseNotFound As Integer = 25046
        Friend Const FileAlreadyExists As Integer = 25114

        Public ReadOnly Property NativeError As Integer

        Friend Sub New(ByVal message As String, ByVal nativeError As Integer)
            MyBase.New(message)
            Me.NativeError = nativeError
        End Sub

    End Class

    Public Class SqlCeConnection
        Inherits SqliteConnection

        Private _ConnectionString As String

        ''' <summary>
        ''' Reads back the SQL Server Compact string as given; the SQLite connection gets its file.
        ''' </summary>
        Public Overrides Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal value As String)
                _ConnectionString = value
                MyBase.ConnectionString = ToSqliteConnectionString(value, SqliteOpenMode.ReadWrite)
            End Set
        End Property

        Public Overrides Sub Open()
            Dim fileName As String = GetFileName(_ConnectionString)
            If Not File.Exists(fileName) Then Throw DatabaseNotFoundException(fileName)
            MyBase.Open()
        End Sub

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand With {.Connection = Me}
        End Function

        ''' <summary>
        ''' The file named by "Data Source" (or "DataSource"), with "\" read as the folder separator.
        ''' </summary>
        Friend Shared Function GetFileName(ByVal connectionString As String) As String
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim value As Object = Nothing
            If Not builder.TryGetValue("Data Source", value) Then builder.TryGetValue("DataSource", value)
            If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString) Then
                Throw New ArgumentException("The connection string has no Data Source.")
            End If
            Return value.ToString.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>
        ''' Pooling is off so that the file is released when the connection closes.
        ''' </summary>
        Friend Shared Function ToSqliteConnectionString(ByVal connectionString As String, ByVal mode As SqliteOpenMode) As String
            If String.IsNullOrEmpty(connectionString) Then Return connectionString
            Dim builder As New SqliteConnectionStringBuilder With {
                .DataSource = GetFileName(connectionString), .Mode = mode, .Pooling = False}
            Return builder.ToString
        End Function

        Friend Shared Function DatabaseNotFoundException(ByVal fileName As String) As SqlCeException
            Return New SqlCeException(String.Format(Globalization.CultureInfo.InvariantCulture,
                "The database file cannot be found. Check the path to the database. [ Data Source = {0} ]", fileName),
                SqlCeException.DatabaseNotFound)
        End Function

    End Class

    Public Class SqlCeCommand
        Inherits SqliteCommand

        Private Shared ReadOnly IdentityColumnType As New Regex(
            "\b\w+\s+IDENTITY\b(\s*\(\s*-?\d+\s*,\s*-?\d+\s*\))?", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' A string literal, with the N of a Unicode literal before it; whole literals are matched,
        ''' so an N' inside a string is left alone.
        ''' </summary>
        Private Shared ReadOnly StringLiteral As New Regex("(?:(?<!\w)[Nn])?('(?:[^']|'')*')")

        ''' <summary>
        ''' "int IDENTITY(1,1)" is given to SQLite as "INTEGER", which makes a key column a rowid
        ''' column that numbers itself; N'text' is given as 'text'.
        ''' </summary>
        Public Overrides Property CommandText As String
            Get
                Return MyBase.CommandText
            End Get
            Set(ByVal value As String)
                MyBase.CommandText = If(value Is Nothing, value, StringLiteral.Replace(IdentityColumnType.Replace(value, "INTEGER"), "$1"))
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Database file tasks on the database of LocalConnectionString.
    ''' </summary>
    Public NotInheritable Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly LocalConnectionString As String

        Public Sub New(ByVal connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Makes a new, empty database file. An existing file is an error.
        ''' </summary>
        Public Sub CreateDatabase()
            Dim fileName As String = SqlCeConnection.GetFileName(LocalConnectionString)
            If File.Exists(fileName) Then
                Throw New SqlCeException(String.Format(Globalization.CultureInfo.InvariantCulture,
                    "The database file already exists. [ File name = {0} ]", fileName), SqlCeException.FileAlreadyExists)
            End If
            ' SQLite writes the file on its first change; setting user_version is one.
            Execute(SqliteOpenMode.ReadWriteCreate, "PRAGMA user_version = 1")
        End Sub

        ''' <summary>
        ''' Rebuilds the database in place, or into the file of destConnectionString when one is given.
        ''' </summary>
        Public Sub Compact(ByVal destConnectionString As String)
            If String.IsNullOrEmpty(destConnectionString) Then
                Execute(SqliteOpenMode.ReadWrite, "VACUUM")
            Else
                Dim destFileName As String = SqlCeConnection.GetFileName(destConnectionString)
                If File.Exists(destFileName) Then
                    Throw New SqlCeException(String.Format(Globalization.CultureInfo.InvariantCulture,
                        "The database file already exists. [ File name = {0} ]", destFileName), SqlCeException.FileAlreadyExists)
                End If
                Execute(SqliteOpenMode.ReadWrite, "VACUUM INTO '" & destFileName.Replace("'", "''") & "'")
            End If
        End Sub

        ''' <summary>
        ''' Frees unused pages.
        ''' </summary>
        Public Sub Shrink()
            Execute(SqliteOpenMode.ReadWrite, "VACUUM")
        End Sub

        ''' <summary>
        ''' Rebuilds the indexes and the file, in place or into the file of destConnectionString.
        ''' The database is rebuilt whole whichever repair option is given.
        ''' </summary>
        Public Sub Repair(ByVal destConnectionString As String, ByVal options As Integer)
            Execute(SqliteOpenMode.ReadWrite, "REINDEX")
            Compact(destConnectionString)
        End Sub

        ''' <summary>
        ''' A 3.5 file is already in the one format this engine writes; the database is only
        ''' checked to open.
        ''' </summary>
        Public Sub Upgrade()
            Execute(SqliteOpenMode.ReadOnly, "PRAGMA user_version")
        End Sub

        Private Sub Execute(ByVal mode As SqliteOpenMode, ByVal commandText As String)
            Dim fileName As String = SqlCeConnection.GetFileName(LocalConnectionString)
            If mode <> SqliteOpenMode.ReadWriteCreate AndAlso Not File.Exists(fileName) Then
                Throw SqlCeConnection.DatabaseNotFoundException(fileName)
            End If
            Using connection As New SqliteConnection(SqlCeConnection.ToSqliteConnectionString(LocalConnectionString, mode))
                connection.Open()
                Using command As SqliteCommand = connection.CreateCommand()
                    command.CommandText = commandText
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
