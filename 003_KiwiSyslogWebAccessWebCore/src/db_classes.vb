Imports System.Data.SqlServerCe

#Region "Event Databases Interface Class"
Public Class db_event
    'database connection
    Public m_db As SqlCeConnection
    Private m_dbConnStr As String

    'error state constants
    Const SUCCESS As Integer = 0
    Const ERROR_OCCURRED As Integer = 1

    Public Sub New(ByVal sDBPath As String)
        Dim sConnStr As String

        'open event database connection
        sConnStr = "Data Source=" & sDBPath & ";Max Database Size=4091; AutoShrink Threshold=5; Persist Security Info=False;"
        m_dbConnStr = sConnStr

        Try
            m_db = New SqlCeConnection(m_dbConnStr)
            m_db.Open()
        Catch ex As Exception
            Throw New app_exception(14, "Event database initialization failure.", app_exception.errSeverity.Critical, True, ex.Message)
        End Try
    End Sub

    Public Function Exec(ByVal sSQL As String, Optional ByRef dt As DataTable = Nothing) As UInt32
        Dim da As SqlCeDataAdapter

        Try
            da = New SqlCeDataAdapter(sSQL, m_db)
            dt = New DataTable()
            da.Fill(dt)

        Catch ex As Exception
            Throw New app_exception(3, "Event database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            da = Nothing
        End Try

        Return SUCCESS
    End Function

    Public Sub Reset()
        'RESET THE EVENT DB
        'close, initialize, set local connection to event DB
        Try
            m_db.Close()
        Catch ex As Exception
            Throw New app_exception(16, "Event database reset failure.  (Event database could not be closed).", app_exception.errSeverity.Warning, True, ex.Message)
        End Try

        m_db = Nothing

        'reinitialize
        Try
            m_db = New SqlCeConnection(m_dbConnStr)
            m_db.Open()
        Catch ex As Exception
            Throw New app_exception(17, "Event database reset failure.  (Event database could not be initialized).", app_exception.errSeverity.Critical, True, ex.Message)
        End Try
    End Sub

    Public Function BeginTrans() As UInt32
        Dim cmd As SqlCeCommand
        Try
            cmd = New SqlCeCommand("BEGIN TRANSACTION", m_db)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New app_exception(3, "Event database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            cmd = Nothing
        End Try
        Return SUCCESS
    End Function

    Public Function CommitTrans() As UInt32
        Dim cmd As SqlCeCommand
        Try
            cmd = New SqlCeCommand("COMMIT", m_db)
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New app_exception(3, "Event database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            cmd = Nothing
        End Try
        Return SUCCESS
    End Function

    Public Function RollbackTrans() As UInt32
        Dim cmd As SqlCeCommand
        Try
            cmd = New SqlCeCommand("ROLLBACK", m_db)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New app_exception(3, "Event database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            cmd = Nothing
        End Try
        Return SUCCESS
    End Function
End Class
#End Region

#Region "System Database Interface Class"
Public Class db_system

    'database connection
    Public m_db As SqlCeConnection
    Private m_dbConnStr As String

    'error state constants
    Const SUCCESS As Integer = 0
    Const ERROR_OCCURRED As Integer = 1

    'license
    Private m_LicFilePath As String = Nothing

    'local transaction object
    Private m_localTransaction As SqlCeTransaction = Nothing

    Public Sub New(ByVal sDBPath As String)
        Dim sConnStr As String

        'open system database connection
        sConnStr = "Data Source=" & sDBPath & ";Max Database Size=4091; Persist Security Info=False;"
        m_dbConnStr = sConnStr
        Try
            m_db = New SqlCeConnection(m_dbConnStr)
            m_db.Open()
        Catch ex As Exception
            Throw New app_exception(10, "System database initialization failure.", app_exception.errSeverity.Critical, True, ex.Message)
        End Try
    End Sub

    Public Function Exec(ByVal sSQL As String, ByRef dt As DataTable) As UInt32
        Dim da As SqlCeDataAdapter

        Try
            da = New SqlCeDataAdapter(sSQL, m_db)
            dt = New DataTable()
            da.Fill(dt)

        Catch ex As Exception
            Throw New app_exception(4, "System database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            da = Nothing
        End Try

        Return SUCCESS
    End Function
    Public Function Exec(ByVal sSQL As String, Optional ByVal values() As Object = Nothing) As UInt32
        Dim cmd As SqlCeCommand

        Try
            cmd = New SqlCeCommand(sSQL, m_db)

            'values stand in the statement as @p0, @p1, ...
            If Not values Is Nothing Then
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
            End If

            'if we have a local transaction activate it
            'I use this here because some stuff is done outside of a typical sproc (by lib)
            'and I want to orchestrate rollbacks essentially separately but these still need 
            'a lock so i can actually perform them as part of a running db transaction
            If Not m_localTransaction Is Nothing Then cmd.Transaction = m_localTransaction

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New app_exception(4, "System database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            cmd = Nothing
        End Try

        Return SUCCESS
    End Function

    Public Sub Reset()
        'RESET THE SYSTEM DB (if the license file changed on the system)
        'close, initialize, set local connection to system DB
        Try
            m_db.Close()
        Catch ex As Exception
            Throw New app_exception(12, "System database reset failure.  (System database could not be closed).", app_exception.errSeverity.Warning, True, ex.Message)
        End Try

        m_db = Nothing

        'reinitialize
        Try
            m_db = New SqlCeConnection(m_dbConnStr)
            m_db.Open()
        Catch ex As Exception
            Throw New app_exception(13, "System database reset failure.  (System database could not be initialized).", app_exception.errSeverity.Critical, True, ex.Message)
        End Try
    End Sub

    Public Function BeginTrans() As UInt32
        Try
            m_localTransaction = m_db.BeginTransaction()
        Catch ex As Exception
            Throw New app_exception(4, "System database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        End Try
        Return SUCCESS
    End Function

    Public Function CommitTrans() As UInt32
        Try
            m_localTransaction.Commit()
        Catch ex As Exception
            Throw New app_exception(4, "System database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            m_localTransaction = Nothing
        End Try
        Return SUCCESS
    End Function

    Public Function RollbackTrans() As UInt32
        Try
            m_localTransaction.Rollback()
        Catch ex As Exception
            Throw New app_exception(4, "System database general exception.", app_exception.errSeverity.Critical, True, ex.Message)
        Finally
            m_localTransaction = Nothing
        End Try
        Return SUCCESS
    End Function
End Class
#End Region
