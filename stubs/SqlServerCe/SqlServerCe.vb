' Stand-in for SQL Server Compact 4.0 (System.Data.SqlServerCe), which runs on Windows only and which
' no package registry here serves. It hands the work on to SQLite through Mono.Data.Sqlite: an .sdf
' file is a SQLite database file. Only the members that this project calls are here.

Public Class SqlCeConnection
    Implements IDisposable
    Friend ReadOnly Inner As SqliteConnection

    ''' <summary>
    ''' Only the Data Source of a SQL Server Compact connection string is read.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        Dim settings As New DbConnectionStringBuilder()
        settings.ConnectionString = connectionString
        ' Like SQL Server Compact, Open fails on a file that does not exist.
        Inner = New SqliteConnection("Data Source=" & CStr(settings("Data Source")) & ";FailIfMissing=True")
    End Sub

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Sub Close()
        Inner.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub

    Public Function BeginTransaction() As SqlCeTransaction
        Return New SqlCeTransaction(Inner.BeginTransaction())
    End Function
End Class

Public Class SqlCeTransaction
    Friend ReadOnly Inner As SqliteTransaction

    Friend Sub New(ByVal transaction As SqliteTransaction)
        Inner = transaction
    End Sub

    Public Sub Commit()
        Inner.Commit()
    End Sub

    Public Sub Rollback()
        Inner.Rollback()
    End Sub
End Class

Public Class SqlCeCommand
    Private ReadOnly mInner As SqliteCommand

    Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
        mInner = New SqliteCommand(ToSqlite(commandText), connection.Inner)
    End Sub

    Public WriteOnly Property Transaction() As SqlCeTransaction
        Set(ByVal value As SqlCeTransaction)
            mInner.Transaction = value.Inner
        End Set
    End Property

    Public ReadOnly Property Parameters() As SqlCeParameterCollection
        Get
            Return New SqlCeParameterCollection(mInner.Parameters)
        End Get
    End Property

    Public Function ExecuteNonQuery() As Integer
        Return mInner.ExecuteNonQuery()
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(mInner.ExecuteReader())
    End Function

    Public Sub Dispose()
        mInner.Dispose()
    End Sub

    ''' <summary>
    ''' SQL Server Compact reads + beside a string as concatenation and the literals 'true' and
    ''' 'false' as the bit values 1 and 0; SQLite needs || and the numbers. Nothing else changes,
    ''' and nothing inside a string literal.
    ''' </summary>
    Friend Shared Function ToSqlite(ByVal sql As String) As String
        ' The captured string literals stand at the odd indexes, the text between them at the even.
        Dim parts() As String = Regex.Split(sql, "('(?:[^']|'')*')")
        For i As Integer = 0 To parts.Length - 1
            If i Mod 2 = 1 Then
                If parts(i).ToLower() = "'true'" Then parts(i) = "1 "
                If parts(i).ToLower() = "'false'" Then parts(i) = "0 "
            Else
                If i > 0 Then parts(i) = Regex.Replace(parts(i), "^(\s*)\+", "$1||")
                If i < parts.Length - 1 Then parts(i) = Regex.Replace(parts(i), "\+(\s*)$", "||$1")
            End If
        Next
        Return String.Concat(parts)
    End Function
End Class

Public Class SqlCeParameterCollection
    Private ReadOnly mInner As SqliteParameterCollection

    Friend Sub New(ByVal parameters As SqliteParameterCollection)
        mInner = parameters
    End Sub

    Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As DbParameter
        Return mInner.AddWithValue(parameterName, value)
    End Function
End Class

Public Class SqlCeDataReader
    Private ReadOnly mInner As SqliteDataReader

    Friend Sub New(ByVal reader As SqliteDataReader)
        mInner = reader
    End Sub

    Public Function Read() As Boolean
        Return mInner.Read()
    End Function

    Public ReadOnly Property FieldCount() As Integer
        Get
            Return mInner.FieldCount
        End Get
    End Property

    Public Function GetValues(ByVal values() As Object) As Integer
        Return mInner.GetValues(values)
    End Function

    Public Function GetName(ByVal ordinal As Integer) As String
        Return mInner.GetName(ordinal)
    End Function

    Public Function GetFieldType(ByVal ordinal As Integer) As Type
        Return mInner.GetFieldType(ordinal)
    End Function

    Public Sub Close()
        mInner.Close()
    End Sub
End Class

Public Class SqlCeDataAdapter
    Inherits DbDataAdapter

    Public Sub New(ByVal selectCommandText As String, ByVal connection As SqlCeConnection)
        SelectCommand = New SqliteCommand(SqlCeCommand.ToSqlite(selectCommandText), connection.Inner)
    End Sub
End Class
