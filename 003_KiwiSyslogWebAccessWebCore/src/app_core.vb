Imports System.Data.SqlServerCe
''' <summary>
''' Data layer over two stores: an event store and a system store. It serves filters, highlights,
''' event types and fields, users, and paged or counted event queries built from stored filters.
''' Every public method except AuthUser returns SUCCESS (0) or ERROR_OCCURRED (1) instead of
''' throwing. Failures are pushed onto an internal error stack and logged, and callers read them
''' back through FormatError or PopError. Each public method first tests bInitialized, so an
''' instance whose database files were not found answers every call with error 1.
''' </summary>
Public Class app_Core

    ''' <summary>
    ''' Store holding the event tables. Event queries, counts and non-enum lookup values run against
    ''' it, both through Exec and through SqlCe readers opened on its m_db connection.
    ''' </summary>
    Public dbEvent As db_event
    ''' <summary>
    ''' Store holding Filter, FilterItem, Highlight, HighlightItem, EventType, EventField,
    ''' EventFieldEnum and User. Every write in this class goes through it between BeginTrans and
    ''' CommitTrans.
    ''' </summary>
    Public dbSystem As db_system
    ''' <summary>
    ''' Last-in-first-out collection of app_exception objects filled by PushError. It is emptied
    ''' only by PopError, FormatError or ClearErrors, so errors from earlier calls stay on it until
    ''' the caller drains it.
    ''' </summary>
    Private AppErrorStack As Stack
    ''' <summary>
    ''' Assigned only in the constructor and True once both database objects were created. Every
    ''' public method tests it first and pushes error 1 when it is False.
    ''' </summary>
    Private bInitialized As Boolean
    Private m_UID As UInteger = 1
    ''' <summary>
    ''' Return codes shared by the public methods (AuthUser returns Boolean instead). PopError also
    ''' uses ERROR_OCCURRED to signal an empty stack.
    ''' </summary>
    Const SUCCESS As Integer = 0
    Const ERROR_OCCURRED As Integer = 1
    ''' <summary>
    ''' Error log path handed to the constructor, kept next to the logging object built from it.
    ''' </summary>
    Private mErrorLogPath As String
    ''' <summary>
    ''' Days left in the evaluation period, written by CTP_Timelock. It stays 0 until that method
    ''' runs and is clamped to 0 once the period has run out.
    ''' </summary>
    Public appExpire As Integer = 0
    ''' <summary>
    ''' Logging object created in the constructor from the error log path.
    ''' </summary>
    Private mMyEventLog As SWEventLogging

  ''' <summary>
  ''' Builds the logger and the error stack unconditionally, then creates the two database objects
  ''' only when both files exist. A file that does not exist leaves bInitialized False and both
  ''' database fields Nothing without throwing, so callers learn of it only from error 1 on later
  ''' calls. An app_exception raised while opening a store is passed on to the caller instead.
  ''' </summary>
  Public Sub New(ByVal Event_DBPath As String, ByVal System_DBPath As String, ByVal ErrorLogPath As String)

    ' Initialize the Error Logging
    Me.mErrorLogPath = ErrorLogPath
    Me.mMyEventLog = New SWEventLogging("KiwiSyslogWebAccess", ErrorLogPath)

    ' Initialize the error stack
    Me.AppErrorStack = New Stack(255)

    ' Verify database paths
    If System.IO.File.Exists(Event_DBPath) = False Or System.IO.File.Exists(System_DBPath) = False Then

      ' One or more database files are missing
      Me.bInitialized = False

    Else

      ' Initialize the Event database
      Try
        ' The event store is opened first, so a failure here leaves dbSystem unset, and the
        ' rethrow skips the rest of the constructor.
        Me.dbEvent = New db_event(Event_DBPath)
      Catch ex As app_exception
        ' Rethrown rather than pushed: a constructor that throws returns no instance, so nothing
        ' could later read the error stack.
        Throw ex
      End Try

      ' Initialize the System database
      Try
        ' Reached only after the event store opened without an exception.
        Me.dbSystem = New db_system(System_DBPath)
      Catch ex As app_exception
        Throw ex
      End Try

      ' App core is ready
      Me.bInitialized = True
    End If

  End Sub

  ''' <summary>
  ''' Checks the evaluation period and stores the number of days left in appExpire.
  ''' </summary>
  ''' <returns>True while the evaluation period has not run out.</returns>
  Private Function CTP_Timelock(ByRef dtNow As Date) As Boolean
    ' Static, so one copy of the start text is shared across calls. It is converted with
    ' Convert.ToDateTime on every call.
    Static strStartDate As String = "2009-01-15"
    Dim iDays As Integer

    ' CInt narrows the Long that DateDiff returns for the day interval.
    iDays = CInt(DateDiff(DateInterval.Day, Convert.ToDateTime(strStartDate), dtNow))
    ' The test is on days remaining, so the last call that returns True is on the 60th day after
    ' the start.
    If 60 - iDays < 0 Then
      appExpire = 0
      Return False
    Else
      appExpire = 60 - iDays
      Return True
    End If
  End Function

#Region "Error Handling Functions"

  ''' <summary>
  ''' Severity codes this class exposes through PopError. Values from app_exception.errSeverity are
  ''' converted into it by number, so the two enums have to keep matching numbers.
  ''' </summary>
  Public Enum errSeverity As Integer
    Informational = 1
    Debug = 2
    Warning = 16
    Critical = 28
  End Enum

  ''' <summary>
  ''' Pushes an error condition onto the error stack.
  ''' </summary>
  Private Sub PushError(ByVal AppErr As app_exception)
    ' Pushed before logging, so the error is already on the stack even if the log write raises.
    Me.AppErrorStack.Push(AppErr)
    Dim strErrLogString As String = vbNullString
    Dim strErrLogType As String = vbNullString

    strErrLogString = AppErr.ErrorDescription & " [" & AppErr.ErrorCode & "]"
    If AppErr.InnerErrorFlag = True Then _
      strErrLogString &= " - " & AppErr.InnerErrorDescription
    Select Case AppErr.ErrorSeverity
      Case app_exception.errSeverity.Critical
        SWEventLogging.WriteEntryAndLogToFile(strErrLogString, System.Diagnostics.EventLogEntryType.Error)
      Case app_exception.errSeverity.Warning
        SWEventLogging.WriteEntryAndLogToFile(strErrLogString, System.Diagnostics.EventLogEntryType.Warning)
      Case app_exception.errSeverity.Informational
        SWEventLogging.WriteEntryAndLogToFile(strErrLogString, System.Diagnostics.EventLogEntryType.Information)
      Case Else
        SWEventLogging.WriteEntryAndLogToFile(strErrLogString, System.Diagnostics.EventLogEntryType.Information)
    End Select
  End Sub

  'Pops all errors and returns a string containing each error's information.
  Public Function FormatError() As String
    Dim ErrCode As UInteger
    Dim ErrDesc As String = ""
    Dim ErrSeverity As errSeverity
    Dim InnerErrorFlag As Boolean
    Dim InnerErrorDesc As String = ""

    Dim strMsg As String
    Dim strErr As String

    strErr = Nothing
    ' Stops when PopError reports ERROR_OCCURRED, which it does when the stack has no more
    ' entries.
    While PopError(ErrCode, ErrDesc, ErrSeverity, InnerErrorFlag, InnerErrorDesc) = SUCCESS
      If InnerErrorFlag = False Then
        strMsg = ErrCode & ": " & ErrDesc & " (" & ErrSeverity & ")" & vbNewLine & vbNewLine
      Else
        strMsg = ErrCode & ": " & ErrDesc & " (" & ErrSeverity & ")" & vbNewLine & InnerErrorDesc & vbNewLine & vbNewLine
      End If
      ' Prepending undoes the stack's newest-first order, restoring the order in which the errors
      ' were pushed.
      strErr = strMsg & strErr
    End While
    Return strErr
  End Function

  ''' <summary>
  ''' Clears the error stack
  ''' </summary>
  Public Sub ClearErrors()
    ' Discards pending errors without reading them. They were already written to the log when
    ' pushed.
    Me.AppErrorStack.Clear()
  End Sub

  ''' <summary>
  ''' Pops an error condition off the error stack.
  ''' </summary>
  ''' <param name="ErrorCode">Error code number.</param>
  ''' <param name="ErrorDesc">Error description string.</param>
  ''' <param name="ErrorSeverity">Error condition severity.</param> 
  Public Function PopError(ByRef ErrorCode As UInteger, ByRef ErrorDesc As String, _
           ByRef ErrorSeverity As app_Core.errSeverity, Optional ByRef InnerErrorFlag As Boolean = False, Optional ByRef InnerErrorDesc As String = Nothing) As UInteger
    ' On an empty stack, returns ERROR_OCCURRED without touching any ByRef argument. Otherwise it
    ' removes the newest error and copies its fields out.
    Dim AppErr As app_exception

    Try
      ' Stack.Pop throws InvalidOperationException when the stack is empty. That case becomes the
      ' ERROR_OCCURRED return.
      AppErr = CType(AppErrorStack.Pop, app_exception)
    Catch ex As InvalidOperationException
      Return ERROR_OCCURRED
    End Try

    ErrorCode = AppErr.ErrorCode
    ErrorDesc = AppErr.ErrorDescription
    ' Converted by numeric value from app_exception's severity enum to this class's errSeverity.
    ErrorSeverity = CType(AppErr.ErrorSeverity, errSeverity)
    InnerErrorFlag = AppErr.InnerErrorFlag
    InnerErrorDesc = AppErr.InnerErrorDescription

    Return SUCCESS
  End Function
#End Region

#Region "Filter Functions"

  ''' <summary>
  ''' Returns a list of filter ID's.
  ''' </summary>
  ''' <param name="FID"> Array of FID values.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetFilterList(ByVal UID As UInteger, ByRef FID() As UInteger) As UInteger
    Dim DTBL As DataTable
    Dim x As UInteger
    Dim FilterID() As UInteger
    Dim ret As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    DTBL = New DataTable
    Try
      ' UID is numeric, so concatenation puts an unquoted number into the statement.
      ' PublicShared<>0 treats any non-zero stored value as shared.
      ret = dbSystem.Exec("SELECT FID FROM Filter WHERE UID=" & UID & " OR PublicShared<>0", DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      FID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(2, "No filters found.", app_exception.errSeverity.Warning))
      FID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      ' An upper bound of Count - 1 gives exactly Count elements. The zero-row case returned
      ' above, so the bound is at least 0.
      ReDim FilterID(DTBL.Rows.Count - 1)
      x = 0
      For x = 0 To DTBL.Rows.Count - 1
        FilterID(x) = DTBL.Rows(x).Item(0)
      Next
      FID = FilterID
      DTBL = Nothing
      Return SUCCESS
    End If

  End Function

  ''' <summary>
  ''' Returns a data table containing filter items.
  ''' </summary>
  ''' <param name="FilterItemsDataTable">Data table containing the requested filter items.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetFilterItems(ByVal UID As UInteger, ByVal FID As UInteger, ByRef FilterItemsDataTable As DataTable) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to find the selected filter
    DTBL = New DataTable
    Try
      ' Both keys are needed because FIDs are numbered per user (see AddFilter), so the same FID
      ' can exist under several UIDs.
      ret = dbSystem.Exec("SELECT UID,FID,ETID,EFID,FIID,ValuePredicate,ValueOperator, LogicalOperator,Value,ValueEx, PFIID " & _
                  "FROM FilterItem WHERE UID=" & UID & " AND FID=" & FID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      FilterItemsDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    FilterItemsDataTable = DTBL
    Return SUCCESS
  End Function

  ''' <summary>
  ''' Returns a data table containing the filter list.
  ''' </summary>
  ''' <param name="FilterDataTable">Data table containing the requested filter list.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetFilterList(ByVal UID As UInteger, ByVal IncludePublicShared As Boolean, ByRef FilterDataTable As DataTable) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query
    DTBL = New DataTable
    Try
      If IncludePublicShared = True Then
        ' CAST to nvarchar plus "|" builds keys such as UID 3 and FID 7 giving "3|7". A shared
        ' filter from another user therefore keeps its owner's UID for a later GetFilter call.
        ret = dbSystem.Exec("SELECT CAST(UID AS nvarchar(20)) + '|' + CAST(FID AS nvarchar(20)) AS UIDFID, Name, PublicShared " & _
                            "FROM Filter WHERE UID=" & UID & " OR PublicShared<>0 ORDER BY UID ASC, PublicShared ASC, Name ASC", DTBL)
      Else
        ret = dbSystem.Exec("SELECT CAST(UID AS nvarchar(20)) + '|' + CAST(FID AS nvarchar(20)) AS UIDFID, Name, PublicShared " & _
                            "FROM Filter WHERE UID=" & UID & " ORDER BY UID ASC, Name ASC", DTBL)
      End If
    Catch ex As app_exception
      Me.PushError(ex)
      FilterDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(2, "No filters found.", app_exception.errSeverity.Warning))
      FilterDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      FilterDataTable = DTBL
      Return SUCCESS
    End If

  End Function

  ''' <summary>
  ''' Returns the details of a filter.
  ''' </summary>
  ''' <param name="FLTR">Filter object containing requested filter details.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetFilter(ByVal UID As UInteger, ByVal FID As UInteger, ByRef FLTR As filter) As UInteger
    Dim DTBL As DataTable
    Dim tmpFilter As filter
    Dim tmpFilterItemDataTable As DataTable
    Dim tmpFilterItem As filter_item
    Dim theFilterItems As List(Of filter_item)
    Dim cnt As Integer
    Dim ret As UInteger
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to find the selected filter
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT FID, Name, PublicShared, Custom, CustomSQL, EventGridSettings, DefaultETID " & _
                          "FROM Filter WHERE UID=" & UID & " AND FID=" & FID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      FLTR = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(5, "Requested filter not found.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      Return ERROR_OCCURRED
    End If

    'Create the filter object
    tmpFilter = New filter
    ' SafeCast turns NULL columns into Nothing, which each property receives as its type's default
    ' (0, False or Nothing). The indexes follow the SELECT list order, so the two have to change
    ' together.
    tmpFilter.FID = SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "uint32")
    tmpFilter.Name = SafeCast(DTBL.Rows(0)(1), DTBL.Rows(0).IsNull(1), "string")
    tmpFilter.PublicShared = SafeCast(DTBL.Rows(0)(2), DTBL.Rows(0).IsNull(2), "boolean")
    tmpFilter.Custom = SafeCast(DTBL.Rows(0)(3), DTBL.Rows(0).IsNull(3), "boolean")
    tmpFilter.CustomSQL = SafeCast(DTBL.Rows(0)(4), DTBL.Rows(0).IsNull(4), "string")
    tmpFilter.EventGridSettings = SafeCast(DTBL.Rows(0)(5), DTBL.Rows(0).IsNull(5), "string")
    tmpFilter.DefaultETID = SafeCast(DTBL.Rows(0)(6), DTBL.Rows(0).IsNull(6), "uint32")

    'Obtain the filter items
    tmpFilterItemDataTable = New DataTable
    Try
      ' The item query has no ORDER BY, so the list order is whatever the store returns.
      ret = dbSystem.Exec("SELECT FIID, ETID, EFID, ValuePredicate, ValueOperator, LogicalOperator, Value, ValueEx, PFIID " & _
                          "FROM FilterItem WHERE UID=" & UID & " AND FID=" & FID, tmpFilterItemDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      FLTR = Nothing
      DTBL = Nothing
      tmpFilterItemDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpFilterItemDataTable.Rows.Count = 0 Then
      ' An empty list, not Nothing, marks a filter without items. UpdateFilter and AddFilter treat
      ' Nothing as a separate warning case.
      tmpFilter.items = New List(Of filter_item)
    Else
      theFilterItems = New List(Of filter_item)
      'iterate through the data table that was returned
      For cnt = 0 To tmpFilterItemDataTable.Rows.Count - 1
        'create new filter item object
        tmpFilterItem = New filter_item
        ' FIID comes back as stored. Saves renumber items 1..n in list order, so FIID reflects the
        ' item's position at the last save.
        tmpFilterItem.FIID = SafeCast(tmpFilterItemDataTable.Rows(cnt)(0), tmpFilterItemDataTable.Rows(cnt).IsNull(0), "uint32")
        tmpFilterItem.ETID = SafeCast(tmpFilterItemDataTable.Rows(cnt)(1), tmpFilterItemDataTable.Rows(cnt).IsNull(1), "uint32")
        tmpFilterItem.EFID = SafeCast(tmpFilterItemDataTable.Rows(cnt)(2), tmpFilterItemDataTable.Rows(cnt).IsNull(2), "uint32")
        tmpFilterItem.ValuePredicate = SafeCast(tmpFilterItemDataTable.Rows(cnt)(3), tmpFilterItemDataTable.Rows(cnt).IsNull(3), "uint32")
        tmpFilterItem.ValueOperator = SafeCast(tmpFilterItemDataTable.Rows(cnt)(4), tmpFilterItemDataTable.Rows(cnt).IsNull(4), "uint32")
        tmpFilterItem.LogicalOperator = SafeCast(tmpFilterItemDataTable.Rows(cnt)(5), tmpFilterItemDataTable.Rows(cnt).IsNull(5), "uint32")
        tmpFilterItem.Value = SafeCast(tmpFilterItemDataTable.Rows(cnt)(6), tmpFilterItemDataTable.Rows(cnt).IsNull(6), "string")
        tmpFilterItem.ValueEx = SafeCast(tmpFilterItemDataTable.Rows(cnt)(7), tmpFilterItemDataTable.Rows(cnt).IsNull(7), "string")
        theFilterItems.Add(tmpFilterItem)
      Next
      tmpFilter.items = theFilterItems
    End If

    FLTR = tmpFilter
    DTBL = Nothing
    tmpFilterItemDataTable = Nothing
    Return SUCCESS

  End Function

  ''' <summary>
  ''' Updates a filter.
  ''' </summary>
  ''' <param name="FLTR">Filter object representing the filter to update.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function UpdateFilter(ByVal UID As UInteger, ByRef FLTR As filter) As UInteger
    Dim ret As UInteger
    Dim tmp_FID As UInteger
    Dim tmpDataTable As DataTable
    Dim loc_noexec_sql_command As String
    Dim myFilterItem As filter_item
    Dim cnt As UInteger
    Dim retcnt As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Ensure the filter object is valid
    If FLTR Is Nothing Then
      Me.PushError(New app_exception(7, "Cannot update filter.  Invalid filter error.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    Else
      ' FLTR.FID selects the row to change; the other fields of FLTR are the new values.
      tmp_FID = FLTR.FID
    End If

    'Verify the filter exists
    tmpDataTable = New DataTable
    Try
      ' Runs before the transaction. A filter that does not exist is Critical error 8, and nothing
      ' is written.
      ret = dbSystem.Exec("SELECT FID FROM Filter WHERE UID=" & UID & " AND FID=" & tmp_FID, tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      ' FLTR is ByRef, so the caller's reference is set to Nothing on this path.
      FLTR = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 Then
      Me.PushError(New app_exception(8, "Cannot update filter.  Filter ID does not exist.", app_exception.errSeverity.Critical))
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    Else
      tmpDataTable = Nothing
    End If

    'Begin database transaction
    Try
      ' Every return after this point has to end the transaction, which is why each Catch below
      ' rolls back before returning.
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Delete all filter items
    Try
      ' Items are deleted before the Filter row is updated, so a failure in the update also brings
      ' the deleted items back through the rollback.
      ret = dbSystem.Exec("DELETE FROM FilterItem WHERE UID=" & UID & " AND FID=" & tmp_FID)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ' If the rollback fails as well, Reset is attempted. Each nested failure is pushed, so
        ' FormatError shows the whole chain, oldest first.
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Update the filter
    loc_noexec_sql_command = "UPDATE Filter SET Name=" & SQLText(FLTR.Name) & _
                             ", PublicShared=" & SQLBool(FLTR.PublicShared) & _
                             ", Custom=" & SQLBool(FLTR.Custom) & _
                             ", CustomSQL=" & SQLText(FLTR.CustomSQL) & _
                             ", EventGridSettings=" & SQLText(FLTR.EventGridSettings) & _
                             ", DefaultETID=" & FLTR.DefaultETID & _
                             " WHERE UID=" & UID & " AND FID=" & tmp_FID
    ' SQLText doubles apostrophes and writes Nothing as '', so a Nothing Name or CustomSQL is
    ' stored as an empty string rather than NULL. Booleans are written as quoted literals through
    ' SQLBool.
    Try
      ret = dbSystem.Exec(loc_noexec_sql_command)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Update the filter items
    If FLTR.items Is Nothing Then
      ' A Nothing items list only pushes warning 9 and carries on. The transaction still commits,
      ' leaving the filter with no items because they were deleted above.
      Me.PushError(New app_exception(9, "Updated filter contains no items.", app_exception.errSeverity.Warning))
    Else
      ' retcnt holds the list size, compared after the loop with the number of inserts performed.
      retcnt = FLTR.items.Count
      cnt = 0
      ' Each item is inserted with FIID cnt + 1, so items are renumbered 1, 2, 3… in list order
      ' whatever their old FIID, and PFIID is written as 0. Order matters: GetEvents and
      ' GetEventCount read items ORDER BY FIID and join their conditions in that order.
      For Each myFilterItem In FLTR.items
        loc_noexec_sql_command = "INSERT INTO FilterItem (" & _
                                                  "UID, " & _
                                                  "FID, " & _
                                                  "FIID, " & _
                                                  "ETID, " & _
                                                  "EFID, " & _
                                                  "ValuePredicate, " & _
                                                  "ValueOperator, " & _
                                                  "LogicalOperator, " & _
                                                  "Value, " & _
                                                  "ValueEx, " & _
                                                  "PFIID" & _
                                                  ") VALUES (" & _
                                                  UID & ", " & _
                                                  tmp_FID & ", " & _
                                                  cnt + 1 & ", " & _
                                                  myFilterItem.ETID & ", " & _
                                                  myFilterItem.EFID & ", " & _
                                                  myFilterItem.ValuePredicate & ", " & _
                                                  myFilterItem.ValueOperator & ", " & _
                                                  myFilterItem.LogicalOperator & ", " & _
                                                  SQLText(myFilterItem.Value) & ", " & _
                                                  SQLText(myFilterItem.ValueEx) & ", " & _
                                                  "0)"
        Try
          ret = dbSystem.Exec(loc_noexec_sql_command)
        Catch ex As app_exception
          Me.PushError(ex)
          Try
            ret = dbSystem.RollbackTrans()
          Catch ex2 As app_exception
            Me.PushError(ex2)
            Try
              dbSystem.Reset()
            Catch ex3 As app_exception
              Me.PushError(ex3)
              Return ERROR_OCCURRED
            End Try
            Return ERROR_OCCURRED
          End Try
          Return ERROR_OCCURRED
        End Try
        ' cnt advances only after an insert returned; a failed insert has already returned above.
        cnt += 1
      Next
      myFilterItem = Nothing
      'verify all the items made it into the database table
      If cnt <> retcnt Then
        Me.PushError(New app_exception(18, "Unable to update all Filter Items.", app_exception.errSeverity.Critical))
        Return ERROR_OCCURRED
      End If
    End If

    'End database transaction
    Try
      ' A failed commit also attempts a rollback, with Reset as the fallback, like every other
      ' failure in this method.
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    Return SUCCESS
  End Function

  ''' <summary>
  ''' Adds a filter.
  ''' </summary>
  ''' <param name="FLTR">Filter object structure representing the filter to add.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function AddFilter(ByVal UID As UInteger, ByRef FLTR As filter) As UInteger
    Dim ret As UInteger
    Dim tmpDataTable As DataTable
    Dim new_FID As UInteger
    Dim loc_noexec_sql_command As String
    Dim myFilterItem As filter_item
    Dim cnt As UInteger
    Dim retcnt As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Ensure the filter object is valid
    If FLTR Is Nothing Then
      Me.PushError(New app_exception(34, "Cannot add filter.  Invalid filter error.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain next filter ID
    tmpDataTable = New DataTable
    Try
      ' GROUP BY UID HAVING UID=n returns no row at all for a user without filters, which is why
      ' an empty result rather than a NULL selects FID 1. For example, existing FIDs 1, 2 and 5
      ' for this user give MAX 5 and a new FID of 6.
      ret = dbSystem.Exec("SELECT Max(FID) FROM Filter GROUP BY UID HAVING UID=" & UID, tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      FLTR = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 Then
      new_FID = 1
    Else
      new_FID = tmpDataTable.Rows(0)(0) + 1
    End If
    tmpDataTable = Nothing

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Update the filter
    loc_noexec_sql_command = "INSERT INTO Filter (" & _
                                                  "FID, " & _
                                                  "UID, " & _
                                                  "Name, " & _
                                                  "PublicShared, " & _
                                                  "Custom, " & _
                                                  "CustomSQL, " & _
                                                  "EventGridSettings, " & _
                                                  "DefaultETID" & _
                                                  ") VALUES (" & _
                                                  new_FID & ", " & _
                                                  UID & ", " & _
                                                  SQLText(FLTR.Name) & ", " & _
                                                  SQLBool(FLTR.PublicShared) & ", " & _
                                                  SQLBool(FLTR.Custom) & ", " & _
                                                  SQLText(FLTR.CustomSQL) & ", " & _
                                                  SQLText(FLTR.EventGridSettings) & ", " & _
                                                  FLTR.DefaultETID & _
                                                  ")"
    Try
      ' On this failure the caller's FLTR is set to Nothing before the rollback.
      ret = dbSystem.Exec(loc_noexec_sql_command)
    Catch ex As app_exception
      Me.PushError(ex)
      FLTR = Nothing
      tmpDataTable = Nothing
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Update the filter items
    If FLTR.items Is Nothing Then
      Me.PushError(New app_exception(19, "New filter contains no items.", app_exception.errSeverity.Warning))
    Else
      retcnt = FLTR.items.Count
      cnt = 0
      ' Every item row uses new_FID, the number chosen above, so the items and the filter share
      ' the same UID/FID pair.
      For Each myFilterItem In FLTR.items
        loc_noexec_sql_command = "INSERT INTO FilterItem (" & _
                                                  "UID, " & _
                                                  "FID, " & _
                                                  "FIID, " & _
                                                  "ETID, " & _
                                                  "EFID, " & _
                                                  "ValuePredicate, " & _
                                                  "ValueOperator, " & _
                                                  "LogicalOperator, " & _
                                                  "Value, " & _
                                                  "ValueEx, " & _
                                                  "PFIID" & _
                                                  ") VALUES (" & _
                                                  UID & ", " & _
                                                  new_FID & ", " & _
                                                  cnt + 1 & ", " & _
                                                  myFilterItem.ETID & ", " & _
                                                  myFilterItem.EFID & ", " & _
                                                  myFilterItem.ValuePredicate & ", " & _
                                                  myFilterItem.ValueOperator & ", " & _
                                                  myFilterItem.LogicalOperator & ", " & _
                                                  SQLText(myFilterItem.Value) & ", " & _
                                                  SQLText(myFilterItem.ValueEx) & ", " & _
                                                  "0)"
        Try
          ret = dbSystem.Exec(loc_noexec_sql_command)
        Catch ex As app_exception
          Me.PushError(ex)
          Try
            ret = dbSystem.RollbackTrans()
          Catch ex2 As app_exception
            Me.PushError(ex2)
            Try
              dbSystem.Reset()
            Catch ex3 As app_exception
              Me.PushError(ex3)
              Return ERROR_OCCURRED
            End Try
            Return ERROR_OCCURRED
          End Try
          Return ERROR_OCCURRED
        End Try
        cnt += 1
      Next
      'verify all the items made it into the database table
      If cnt <> retcnt Then
        Me.PushError(New app_exception(18, "Unable to update all Filter Items.", app_exception.errSeverity.Critical))
        Return ERROR_OCCURRED
      End If
    End If

    'End database transaction
    Try
      ' The commit runs before FLTR.FID is filled in, so the caller sees the new FID only when the
      ' rows were committed.
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Success
    FLTR.FID = new_FID
    Return SUCCESS
  End Function

  ''' <summary>
  ''' Deletes a filter.
  ''' </summary>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function DeleteFilter(ByVal UID As UInteger, ByVal FID As UInteger) As UInteger
    Dim ret As UInteger
    Dim DTBL As DataTable

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to find the selected filter
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT FID FROM Filter WHERE UID=" & UID & " AND FID=" & FID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(36, "Cannot delete filter.  Filter ID does not exist.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      DTBL = Nothing
    End If

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Delete the filter
    Try
      ' The Filter row goes first and the items second. Both run in the same transaction, so a
      ' failure in either rolls back both.
      ret = dbSystem.Exec("DELETE FROM Filter WHERE UID=" & UID & " AND FID=" & FID)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Delete filter items
    Try
      ret = dbSystem.Exec("DELETE FROM FilterItem WHERE UID=" & UID & " AND FID=" & FID)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'End database transaction
    Try
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    Return SUCCESS
  End Function

#End Region

#Region "Highlight Functions"

  ''' <summary>
  ''' Returns a list of highlight ID's.
  ''' </summary>
  ''' <param name="HID"> Array of HID values.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetHighlightList(ByVal UID As UInteger, ByRef HID() As UInteger) As UInteger
    Dim DTBL As DataTable
    Dim x As UInteger
    Dim HighlightID() As UInteger
    Dim ret As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT HID FROM Highlight WHERE UID=" & UID & " OR PublicShared<>0", DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      HID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(20, "No highlights found.", app_exception.errSeverity.Warning))
      HID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      ReDim HighlightID(DTBL.Rows.Count - 1)
      x = 0
      For x = 0 To DTBL.Rows.Count - 1
        HighlightID(x) = DTBL.Rows(x).Item(0)
      Next
      HID = HighlightID
      DTBL = Nothing
      Return SUCCESS
    End If

  End Function

  ''' <summary>
  ''' Returns the details of a highlight.
  ''' </summary>
  ''' <param name="HHLT">Highlight object containing requested highlight details.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetHighlight(ByVal UID As UInteger, ByVal HID As UInteger, ByRef HHLT As highlight) As UInteger
    Dim DTBL As DataTable
    Dim tmpHighlight As highlight
    Dim tmpHighlightItemDataTable As DataTable
    Dim theHighlightItems() As highlight_item
    Dim cnt As UInteger
    Dim ret As UInteger
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to find the selected highlight
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT HID, PublicShared FROM Highlight WHERE UID=" & UID & " AND HID=" & HID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      HHLT = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(21, "Requested highlight not found.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      Return ERROR_OCCURRED
    End If

    'Create the highlight object
    tmpHighlight = New highlight
    tmpHighlight.HID = SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "uint32")
    tmpHighlight.PublicShared = SafeCast(DTBL.Rows(0)(1), DTBL.Rows(0).IsNull(1), "boolean")

    'Obtain the highlight items
    tmpHighlightItemDataTable = New DataTable
    Try
      ' Fifteen columns in a fixed order, which the index-based mapping below depends on: index 0
      ' is HIID, 6 is fxFont, 11 and 12 are the colours, and 14 is Enabled.
      ret = dbSystem.Exec("SELECT HIID, " & _
                          "ETID, " & _
                          "EFID, " & _
                          "StringMatch, " & _
                          "RegEx, " & _
                          "IgnoreCase, " & _
                          "fxFont, " & _
                          "fxSize, " & _
                          "fxBold, " & _
                          "fxItalic, " & _
                          "fxUnderline, " & _
                          "fxForecolor, " & _
                          "fxBackcolor, " & _
                          "WholeRow, " & _
                          "Enabled " & _
                          "FROM HighlightItem WHERE UID=" & UID & " AND HID=" & HID, tmpHighlightItemDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      HHLT = Nothing
      DTBL = Nothing
      tmpHighlightItemDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpHighlightItemDataTable.Rows.Count = 0 Then
      Me.PushError(New app_exception(22, "Requested highlight contains no items.", app_exception.errSeverity.Warning))
      tmpHighlight.items = Nothing
    Else
      ' cnt is UInteger. The zero-row case went to the other branch, so Count - 1 is at least 0.
      ReDim theHighlightItems(tmpHighlightItemDataTable.Rows.Count - 1)
      cnt = 0
      For cnt = 0 To tmpHighlightItemDataTable.Rows.Count - 1
        'create new highlight item object
        theHighlightItems(cnt) = New highlight_item
        ' HIID is read back as stored. Saves renumber items 1..n in array order, as for filter
        ' items.
        theHighlightItems(cnt).HIID = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(0), tmpHighlightItemDataTable.Rows(cnt).IsNull(0), "uint32")
        theHighlightItems(cnt).ETID = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(1), tmpHighlightItemDataTable.Rows(cnt).IsNull(1), "uint32")
        theHighlightItems(cnt).EFID = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(2), tmpHighlightItemDataTable.Rows(cnt).IsNull(2), "uint32")
        theHighlightItems(cnt).StringMatch = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(3), tmpHighlightItemDataTable.Rows(cnt).IsNull(3), "string")
        theHighlightItems(cnt).RegEx = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(4), tmpHighlightItemDataTable.Rows(cnt).IsNull(4), "boolean")
        theHighlightItems(cnt).IgnoreCase = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(5), tmpHighlightItemDataTable.Rows(cnt).IsNull(5), "boolean")
        theHighlightItems(cnt).fxFont = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(6), tmpHighlightItemDataTable.Rows(cnt).IsNull(6), "string")
        ' fxSize is handled as text, both here and when saved through SQLText.
        theHighlightItems(cnt).fxSize = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(7), tmpHighlightItemDataTable.Rows(cnt).IsNull(7), "string")
        theHighlightItems(cnt).fxBold = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(8), tmpHighlightItemDataTable.Rows(cnt).IsNull(8), "boolean")
        theHighlightItems(cnt).fxItalic = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(9), tmpHighlightItemDataTable.Rows(cnt).IsNull(9), "boolean")
        theHighlightItems(cnt).fxUnderline = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(10), tmpHighlightItemDataTable.Rows(cnt).IsNull(10), "boolean")
        theHighlightItems(cnt).fxForeColor = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(11), tmpHighlightItemDataTable.Rows(cnt).IsNull(11), "string")
        theHighlightItems(cnt).fxBackColor = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(12), tmpHighlightItemDataTable.Rows(cnt).IsNull(12), "string")
        theHighlightItems(cnt).WholeRow = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(13), tmpHighlightItemDataTable.Rows(cnt).IsNull(13), "boolean")
        theHighlightItems(cnt).Enabled = SafeCast(tmpHighlightItemDataTable.Rows(cnt)(14), tmpHighlightItemDataTable.Rows(cnt).IsNull(14), "boolean")
      Next
      tmpHighlight.items = theHighlightItems
    End If

    HHLT = tmpHighlight
    DTBL = Nothing
    tmpHighlightItemDataTable = Nothing
    Return SUCCESS

  End Function

  ''' <summary>
  ''' Updates a highlight.
  ''' </summary>
  ''' <param name="HHLT">Highlight object representing the highlight to update.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function UpdateHighlight(ByVal UID As UInteger, ByRef HHLT As highlight) As UInteger
    Dim ret As UInteger
    Dim tmp_HID As UInteger
    Dim tmpDataTable As DataTable
    Dim loc_noexec_sql_command As String
    Dim myHighlightItem As highlight_item
    Dim cnt As UInteger
    Dim retcnt As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Ensure the highlight object is valid
    If HHLT Is Nothing Then
      Me.PushError(New app_exception(23, "Cannot update highlight.  Invalid highlight error.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    Else
      tmp_HID = HHLT.HID
    End If

    'Verify the highlight exists
    tmpDataTable = New DataTable
    Try
      ret = dbSystem.Exec("SELECT HID FROM Highlight WHERE UID=" & UID & " AND HID=" & tmp_HID, tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      HHLT = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 Then
      Me.PushError(New app_exception(24, "Cannot update highlight.  Highlight ID does not exist.", app_exception.errSeverity.Critical))
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    Else
      tmpDataTable = Nothing
    End If

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Delete all highlight items
    Try
      ' Deleted first, so the re-inserted HIIDs 1..n replace the old set rather than adding to it.
      ret = dbSystem.Exec("DELETE FROM HighlightItem WHERE UID=" & UID & " AND HID=" & tmp_HID)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Update the highlight
    loc_noexec_sql_command = "UPDATE Highlight " & _
                             "SET PublicShared=" & SQLBool(HHLT.PublicShared) & _
                             "WHERE UID=" & UID & " " & _
                             "AND HID=" & tmp_HID
    ' The Highlight row itself stores only PublicShared; all matching and formatting settings live
    ' in the items.
    Try
      ret = dbSystem.Exec(loc_noexec_sql_command)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Update the highlight items
    If HHLT.items Is Nothing Then
      Me.PushError(New app_exception(25, "Updated highlight contains no items.", app_exception.errSeverity.Warning))
    Else
      ' items is an array here, so its size is Length rather than Count.
      retcnt = HHLT.items.Length
      cnt = 0
      ' HIID is cnt + 1, renumbering in array order. Flags go through SQLBool; match text, font,
      ' size and colours go through SQLText, which writes Nothing as ''.
      For Each myHighlightItem In HHLT.items
        loc_noexec_sql_command = "INSERT INTO HighlightItem (" & _
                               "UID, " & _
                               "HID, " & _
                               "HIID, " & _
                               "ETID, " & _
                               "EFID, " & _
                               "StringMatch, " & _
                               "RegEx, " & _
                               "IgnoreCase, " & _
                               "fxFont, " & _
                               "fxSize, " & _
                               "fxBold, " & _
                               "fxItalic, " & _
                               "fxUnderline, " & _
                               "fxForecolor, " & _
                               "fxBackcolor, " & _
                               "WholeRow, " & _
                               "Enabled" & _
                               ") VALUES (" & _
                               UID & ", " & _
                               tmp_HID & ", " & _
                               cnt + 1 & ", " & _
                               myHighlightItem.ETID & ", " & _
                               myHighlightItem.EFID & ", " & _
                               SQLText(myHighlightItem.StringMatch) & ", " & _
                               SQLBool(myHighlightItem.RegEx) & ", " & _
                               SQLBool(myHighlightItem.IgnoreCase) & ", " & _
                               SQLText(myHighlightItem.fxFont) & ", " & _
                               SQLText(myHighlightItem.fxSize) & ", " & _
                               SQLBool(myHighlightItem.fxBold) & ", " & _
                               SQLBool(myHighlightItem.fxItalic) & ", " & _
                               SQLBool(myHighlightItem.fxUnderline) & ", " & _
                               SQLText(myHighlightItem.fxForeColor) & ", " & _
                               SQLText(myHighlightItem.fxBackColor) & ", " & _
                               SQLBool(myHighlightItem.WholeRow) & ", " & _
                               SQLBool(myHighlightItem.Enabled) & ")"
        Try
          ret = dbSystem.Exec(loc_noexec_sql_command)
        Catch ex As app_exception
          Me.PushError(ex)
          Try
            ret = dbSystem.RollbackTrans()
          Catch ex2 As app_exception
            Me.PushError(ex2)
            Try
              dbSystem.Reset()
            Catch ex3 As app_exception
              Me.PushError(ex3)
              Return ERROR_OCCURRED
            End Try
            Return ERROR_OCCURRED
          End Try
          Return ERROR_OCCURRED
        End Try
        cnt += 1
      Next
      myHighlightItem = Nothing
      'verify all the items made it into the database table
      If cnt <> retcnt Then
        Me.PushError(New app_exception(32, "Unable to update all Highlight Items.", app_exception.errSeverity.Critical))
        Return ERROR_OCCURRED
      End If
    End If

    'End database transaction
    Try
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    Return SUCCESS
  End Function

  ''' <summary>
  ''' Adds a highlight.
  ''' </summary>
  ''' <param name="HHLT">Highlight object structure representing the highlight to add.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function AddHighlight(ByVal UID As UInteger, ByRef HHLT As highlight) As UInteger
    Dim ret As UInteger
    Dim tmpDataTable As DataTable
    Dim new_HID As UInteger
    Dim loc_noexec_sql_command As String
    Dim myHighlightItem As highlight_item
    Dim cnt As UInteger
    Dim retcnt As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Ensure the highlight object is valid
    If HHLT Is Nothing Then
      Me.PushError(New app_exception(35, "Cannot add highlight.  Invalid highlight error.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain next highlight ID
    tmpDataTable = New DataTable
    Try
      ' As in AddFilter, HAVING over GROUP BY returns no row for a user without highlights, which
      ' gives HID 1. HIDs are numbered per user.
      ret = dbSystem.Exec("SELECT Max(HID) FROM Highlight GROUP BY UID HAVING UID=" & UID, tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      HHLT = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 Then
      new_HID = 1
    Else
      new_HID = tmpDataTable.Rows(0)(0) + 1
    End If
    tmpDataTable = Nothing

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Update the highlight
    loc_noexec_sql_command = "INSERT INTO Highlight (" & _
                             "HID, " & _
                             "UID, " & _
                             "PublicShared" & _
                             ") VALUES (" & _
                             new_HID & ", " & _
                             UID & ", " & _
                             SQLBool(HHLT.PublicShared) & _
                             ")"
    Try
      ret = dbSystem.Exec(loc_noexec_sql_command)
    Catch ex As app_exception
      Me.PushError(ex)
      ' The caller's HHLT is set to Nothing on this failure.
      HHLT = Nothing
      tmpDataTable = Nothing
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Update the highlight items
    If HHLT.items Is Nothing Then
      Me.PushError(New app_exception(33, "New highlight contains no items.", app_exception.errSeverity.Warning))
    Else
      retcnt = HHLT.items.Length
      cnt = 0
      ' Every item row carries new_HID and an HIID of cnt + 1.
      For Each myHighlightItem In HHLT.items
        loc_noexec_sql_command = "INSERT INTO HighlightItem (" & _
                               "UID, " & _
                               "HID, " & _
                               "HIID, " & _
                               "ETID, " & _
                               "EFID, " & _
                               "StringMatch, " & _
                               "RegEx, " & _
                               "IgnoreCase, " & _
                               "fxFont, " & _
                               "fxSize, " & _
                               "fxBold, " & _
                               "fxItalic, " & _
                               "fxUnderline, " & _
                               "fxForecolor, " & _
                               "fxBackcolor, " & _
                               "WholeRow, " & _
                               "Enabled" & _
                               ") VALUES (" & _
                               UID & ", " & _
                               new_HID & ", " & _
                               cnt + 1 & ", " & _
                               myHighlightItem.ETID & ", " & _
                               myHighlightItem.EFID & ", " & _
                               SQLText(myHighlightItem.StringMatch) & ", " & _
                               SQLBool(myHighlightItem.RegEx) & ", " & _
                               SQLBool(myHighlightItem.IgnoreCase) & ", " & _
                               SQLText(myHighlightItem.fxFont) & ", " & _
                               SQLText(myHighlightItem.fxSize) & ", " & _
                               SQLBool(myHighlightItem.fxBold) & ", " & _
                               SQLBool(myHighlightItem.fxItalic) & ", " & _
                               SQLBool(myHighlightItem.fxUnderline) & ", " & _
                               SQLText(myHighlightItem.fxForeColor) & ", " & _
                               SQLText(myHighlightItem.fxBackColor) & ", " & _
                               SQLBool(myHighlightItem.WholeRow) & ", " & _
                               SQLBool(myHighlightItem.Enabled) & ")"
        Try
          ret = dbSystem.Exec(loc_noexec_sql_command)
        Catch ex As app_exception
          Me.PushError(ex)
          Try
            ret = dbSystem.RollbackTrans()
          Catch ex2 As app_exception
            Me.PushError(ex2)
            Try
              dbSystem.Reset()
            Catch ex3 As app_exception
              Me.PushError(ex3)
              Return ERROR_OCCURRED
            End Try
            Return ERROR_OCCURRED
          End Try
          Return ERROR_OCCURRED
        End Try
        cnt += 1
      Next
      'verify all the items made it into the database table
      If cnt <> retcnt Then
        Me.PushError(New app_exception(32, "Unable to update all Highlight Items.", app_exception.errSeverity.Critical))
        Return ERROR_OCCURRED
      End If
    End If

    'End database transaction
    Try
      ' HHLT.HID is written only after this commit returns.
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Success
    HHLT.HID = new_HID
    Return SUCCESS
  End Function

  ''' <summary>
  ''' Deletes a highlight.
  ''' </summary>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function DeleteHighlight(ByVal UID As UInteger, ByVal HID As UInteger) As UInteger
    Dim ret As UInteger
    Dim DTBL As DataTable

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to find the selected highlight
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT HID FROM Highlight WHERE UID=" & UID & " AND HID=" & HID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(37, "Cannot delete highlight.  Highlight ID does not exist.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      DTBL = Nothing
    End If

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Delete the highlight
    Try
      ret = dbSystem.Exec("DELETE FROM Highlight " & _
                          "WHERE UID=" & UID & " " & _
                          "AND HID=" & HID)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Delete highlight items
    Try
      ' Uses an Exec overload with @p0 and @p1 placeholders, passing UID and HID in that order as
      ' an array instead of concatenating them into the text.
      ret = dbSystem.Exec("DELETE FROM HighlightItem WHERE UID=@p0 AND HID=@p1", {UID, HID})
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'End database transaction
    Try
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    Return SUCCESS
  End Function

#End Region

#Region "Event Type and Field Functions"

  ''' <summary>
  ''' Obtains a list of event types.
  ''' </summary>
  ''' <param name="EventDataTable">Data table containing the requested event types.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventTypeList(ByRef EventDataTable As DataTable) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT ETID, EventName, SQLName FROM EventType", DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      EventDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(38, "No event types found.", app_exception.errSeverity.Warning))
      EventDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      EventDataTable = DTBL
      Return SUCCESS
    End If
  End Function


  ''' <summary>
  ''' Obtains a list of event fields.
  ''' </summary>
  ''' <param name="EventDataTable">Data table containing the requested event types.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventFieldList(ByVal ETID As UInteger, ByRef EventDataTable As DataTable) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT EFID, FieldName FROM EventField WHERE ETID=" & ETID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      EventDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(57, "No event fields found.", app_exception.errSeverity.Warning))
      EventDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      EventDataTable = DTBL
      Return SUCCESS
    End If
  End Function

  ''' <summary>
  ''' Returns every field of one event type with its EFDTID, the code that SQLiteDT uses to decide
  ''' whether a filter value is quoted. No rows is warning 57, the same code GetEventFieldList uses.
  ''' </summary>
  Public Function GetEventFieldDataTypeList(ByVal ETID As UInteger, ByRef EventDataTable As DataTable) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT EFID, EFDTID FROM EventField WHERE ETID=" & ETID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      EventDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(57, "No event fields found.", app_exception.errSeverity.Warning))
      EventDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      EventDataTable = DTBL
      Return SUCCESS
    End If
  End Function

  ''' <summary>
  ''' Obtains a list of event types.
  ''' </summary>
  ''' <param name="ETID">Array containing a list of event ID's.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventTypeList(ByRef ETID() As UInteger) As UInteger
    Dim DTBL As DataTable
    Dim X As UInteger
    Dim ret As UInteger
    Dim TypeList() As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query
    DTBL = New DataTable

    Try
      ret = dbSystem.Exec("SELECT ETID FROM EventType", DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      ETID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(38, "No event types found.", app_exception.errSeverity.Warning))
      ETID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      ReDim TypeList(DTBL.Rows.Count - 1)
      X = 0
      For X = 0 To DTBL.Rows.Count - 1
        TypeList(X) = DTBL.Rows(X).Item(0)
      Next
      ETID = TypeList
      DTBL = Nothing
      Return SUCCESS
    End If
  End Function

  ''' <summary>
  ''' Obtains an event type.
  ''' </summary>
  ''' <param name="ETYP">Event type object.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventType(ByVal ETID As UInteger, ByRef ETYP As event_type) As UInteger
    Dim ret As UInteger
    Dim DTBL As DataTable
    Dim tmpEventType As event_type
    Dim tmpEventFieldDataTable As DataTable
    Dim theEventFields() As event_field
    Dim cnt As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to obtain the specified event type
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT SQLName, EventName FROM EventType WHERE ETID=" & ETID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      ETYP = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(39, "Requested event type not found.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      Return ERROR_OCCURRED
    End If

    'Create the event type object
    tmpEventType = New event_type
    ' ETID is taken from the argument; the query does not select it.
    tmpEventType.ETID = ETID
    tmpEventType.EntityName = SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "string")
    tmpEventType.EventName = SafeCast(DTBL.Rows(0)(1), DTBL.Rows(0).IsNull(1), "string")

    'Obtain the event fields for the requested event type
    tmpEventFieldDataTable = New DataTable
    Try
      ret = dbSystem.Exec("SELECT EFID, Name, EFDTID FROM EventField WHERE ETID=" & ETID, tmpEventFieldDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      ETYP = Nothing
      DTBL = Nothing
      tmpEventFieldDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpEventFieldDataTable.Rows.Count = 0 Then
      Me.PushError(New app_exception(40, "Requested event type contains no event fields.", app_exception.errSeverity.Warning))
      tmpEventType.items = Nothing
    Else
      ReDim theEventFields(tmpEventFieldDataTable.Rows.Count - 1)
      cnt = 0
      For cnt = 0 To tmpEventFieldDataTable.Rows.Count - 1
        'create new event field object
        theEventFields(cnt) = New event_field
        theEventFields(cnt).EFID = SafeCast(tmpEventFieldDataTable.Rows(cnt)(0), tmpEventFieldDataTable.Rows(cnt).IsNull(0), "uint32")
        theEventFields(cnt).Name = SafeCast(tmpEventFieldDataTable.Rows(cnt)(1), tmpEventFieldDataTable.Rows(cnt).IsNull(1), "string")
        theEventFields(cnt).EFDTID = SafeCast(tmpEventFieldDataTable.Rows(cnt)(2), tmpEventFieldDataTable.Rows(cnt).IsNull(2), "uint32")
      Next
      tmpEventType.items = theEventFields
    End If

    ETYP = tmpEventType
    DTBL = Nothing
    tmpEventFieldDataTable = Nothing
    Return SUCCESS

  End Function

#End Region

#Region "Event Functions"

  ''' <summary>
  ''' Builds a placeholder table with one string column that carries the same fixed title as the
  ''' table. The event methods hand it back on failure, so callers receive a table with a column to
  ''' bind instead of Nothing.
  ''' </summary>
  Private Function GetEmptyDataTable() As DataTable
    Dim DTBL As DataTable
    DTBL = New DataTable("Kiwi Syslog Web Access")
    DTBL.Columns.Add("Kiwi Syslog Web Access", Type.GetType("System.String"))
    Return DTBL
  End Function

  ''' <summary>
  ''' Obtains the total number of events that meet the requirements of the specified filter.
  ''' </summary>
  ''' <param name="EventCount">Contains the number of events.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventCount(ByVal UID As UInteger, ByVal FID As UInteger, ByRef EventCount As UInteger) As UInteger
    Dim DTBL As DataTable   'Stores the filter being read
    Dim ret As UInteger     'Return code
    Dim loc_noexec_sql_command As String  'Non-executing sql command
    Dim sEventName As String

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain filter from db
    DTBL = New DataTable
    Try
      ' UID and FID together select the filter. A miss is Critical error 5.
      ret = dbSystem.Exec("SELECT Custom, CustomSQL, DefaultETID FROM Filter WHERE UID=" & UID & " AND FID=" & FID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      DTBL = Nothing
      EventCount = 0
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(5, "Requested filter not found.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      EventCount = 0
      Return ERROR_OCCURRED
    End If

    'Obtain the event count
    If SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "boolean") = True Then
      'Custom Event
      sEventName = "Custom Event"
      'Lop off anything before " FROM " in the CustomSQL statement so that when the event propertie form loads, it displays a good default event count expression.
      loc_noexec_sql_command = SafeCast(DTBL.Rows(0)(1), DTBL.Rows(0).IsNull(1), "string")
      ' Example: "SELECT a, b FROM Ev WHERE x=1". On the upper-cased copy, InStr returns the
      ' 1-based position 12 for " FROM ". Substring(17, …) then starts at zero-based index 17,
      ' just past " FROM ", giving "SELECT COUNT(*) FROM Ev WHERE x=1". Only the first " FROM "
      ' counts. The search runs on an upper-cased copy, so "from" matches too, while the cut is
      ' taken from the text with its casing as stored.
      Dim CustomSQL_Index As UInteger = 0
      Try
        CustomSQL_Index = InStr(loc_noexec_sql_command.ToUpper, " FROM ", vbBinaryCompare)
        loc_noexec_sql_command = "SELECT COUNT(*) FROM " & loc_noexec_sql_command.Substring(CustomSQL_Index + 5, loc_noexec_sql_command.Length - CustomSQL_Index - 5)
        ret = GetEventCountEx(sEventName, loc_noexec_sql_command, EventCount)
        Return ret
      Catch ex As Exception
        ' An exception in this block, for instance a NULL CustomSQL reaching ToUpper, becomes
        ' warning 53 with EventCount 0.
        Me.PushError(New app_exception(53, "Unable to determine event count.", app_exception.errSeverity.Warning))
        EventCount = 0
        Return ERROR_OCCURRED
      End Try

    Else
      'Created Filter
      Dim sb As New System.Text.StringBuilder
      Dim events As New DataTable
      Try
        ' The three-table join returns one row per item in FIID order. Each row holds the event
        ' type's table name, the field's SQL column, the predicate, operator and logical codes,
        ' Value and ValueEx, the field's EFDTID and the item's ETID. The indexes 0 to 9 used below
        ' follow this SELECT list.
        ret = dbSystem.Exec("SELECT EventType.SQLName, " & _
                      "EventType.EventName, " & _
                      "EventField.SQLName, " & _
                      "FilterItem.ValuePredicate, " & _
                      "FilterItem.ValueOperator, " & _
                      "FilterItem.LogicalOperator, " & _
                      "FilterItem.Value, " & _
                      "FilterItem.ValueEx, " & _
                      "EventField.EFDTID, " & _
                      "FilterItem.ETID " & _
                      "FROM FilterItem, EventField, EventType " & _
                      "WHERE FilterItem.UID=" & UID & " AND FilterItem.FID=" & FID & " " & _
                      "AND FilterItem.ETID=EventField.ETID " & _
                      "AND FilterItem.EFID=EventField.EFID " & _
                      "AND EventField.ETID=EventType.ETID " & _
                      "ORDER BY FilterItem.FIID", events)
      Catch ex As app_exception
        Me.PushError(ex)
        events = Nothing
        EventCount = 0
        Return ERROR_OCCURRED
      End Try

      'verify we have something to do
      If events.Rows.Count = 0 Then
        'No filter items
        Dim qETID As UInteger
        Dim DTBL2 As DataTable
        Dim sql_command As String

        'Get the default Event Type in the filter
        sql_command = Nothing
        ' Without items, DefaultETID alone decides which event table is counted.
        qETID = SafeCast(DTBL.Rows(0)(2), DTBL.Rows(0).IsNull(2), "uint32")

        'Obtain the SQLName of the event type
        DTBL2 = New DataTable
        Try
          ret = dbSystem.Exec("SELECT SQLName FROM EventType WHERE ETID=" & qETID, DTBL2)
        Catch ex As app_exception
          Me.PushError(ex)
          DTBL2 = Nothing
          EventCount = 0
          Return ERROR_OCCURRED
        End Try
        ' Row 0 is read without a count check, so DefaultETID is expected to name an existing
        ' event type.
        sEventName = SafeCast(DTBL2.Rows(0)(0), DTBL2.Rows(0).IsNull(0), "string")
        sql_command = "SELECT Count(*) FROM " & sEventName
        ret = GetEventCountEx(sEventName, sql_command, EventCount)
        Return ret

      Else
        'We have to dynamically construct the core select statement
        sEventName = SafeCast(events.Rows(0)(0), events.Rows(0).IsNull(0), "string")

        '######################################################
        'Build the field select list
        Dim strSelectFields As New System.Text.StringBuilder
        Dim event_fields As New DataTable
        Try
          ' The field list comes from the first item's event type (join column 9), and the FROM
          ' table from the first item's table name. All items are therefore expected to belong to
          ' one event type.
          ret = dbSystem.Exec("SELECT SQLName, FieldName FROM EventField WHERE ETID=" & SafeCast(events.Rows(0)(9), events.Rows(0).IsNull(9), "uint32"), event_fields)
        Catch ex As app_exception
          Me.PushError(ex)
          DTBL = Nothing
          EventCount = 0
          Return ERROR_OCCURRED
        End Try
        Dim i As Integer
        ' Builds "SQLName AS [FieldName]" pairs. The emptiness test on the builder adds a comma
        ' only from the second field on.
        For i = 0 To event_fields.Rows.Count - 1
          If strSelectFields.ToString <> vbNullString Then
            strSelectFields.Append(", ")
          End If
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(0), event_fields.Rows(i).IsNull(0), "string"))
          strSelectFields.Append(" AS [")
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(1), event_fields.Rows(i).IsNull(1), "string"))
          strSelectFields.Append("]")
        Next
        event_fields = Nothing
        '######################################################

        '######################################################
        'Build the filter criteria

        'Begin our query string
        sb.Append("SELECT COUNT(*)")
        sb.Append(" FROM ")
        sb.Append(sEventName)
        sb.Append(" WHERE ")

        'Loop through each filter item
        Dim FIET As event_field.enumFieldType    'Data type of the filteritem's event field
        Dim FIVP As filter_item.enumPredicate   'Value predicate flag of the filteritem
        Dim FIVO As filter_item.enumOperator    'Value operator type of the filteritem
        Dim FILO As filter_item.enumLogicalOperator     'Char that trails this filter item
        ' Example: an item on column Priority with predIsNot, opEqualTo, value "5" and lgopAnd on
        ' a dbInteger field appends "(NOT Priority = 5) AND ". Each item's logical operator
        ' follows its condition, the last item's included. The statement is therefore complete
        ' only when the last item's operator is neither lgopAnd nor lgopOr.
        For i = 0 To events.Rows.Count - 1
          'Pick off some filter items
          FIET = SafeCast(events.Rows(i)(8), events.Rows(i).IsNull(8), "uint32")
          ' The codes are taken by position from the join: 8 is EFDTID, 3 ValuePredicate, 4
          ' ValueOperator and 5 LogicalOperator. SafeCast returns an Integer, which is converted
          ' to each enum type.
          FIVP = SafeCast(events.Rows(i)(3), events.Rows(i).IsNull(3), "uint32")
          FIVO = SafeCast(events.Rows(i)(4), events.Rows(i).IsNull(4), "uint32")
          FILO = SafeCast(events.Rows(i)(5), events.Rows(i).IsNull(5), "uint32")

          'Create the filter items condition
          sb.Append("(")
          ' Only predIsNot changes the output; any other predicate leaves the condition
          ' un-negated.
          If FIVP = filter_item.enumPredicate.predIsNot Then
            sb.Append("NOT ")
          End If
          sb.Append(SafeCast(events.Rows(i)(2), events.Rows(i).IsNull(2), "string"))
          Select Case FIVO
            ' BETWEEN takes Value and ValueEx as its two bounds, each formatted by SQLiteDT for
            ' the field's type.
            Case filter_item.enumOperator.opBetween
              sb.Append(" BETWEEN ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
              sb.Append(" AND ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(7), events.Rows(i).IsNull(7), "string"), FIET))
            Case filter_item.enumOperator.opEqualTo
              sb.Append(" = ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opGreaterThan
              sb.Append(" > ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opGreaterThanOrEqualTo
              sb.Append(" >= ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            ' IN( ) receives Value as a single piece. An integer list such as "1, 2, 3" on a
            ' dbInteger field passes SQLiteDT's check and stays unquoted. On any other type, the
            ' whole text becomes one quoted literal.
            Case filter_item.enumOperator.opInTheList
              sb.Append(" IN(")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
              sb.Append(") ")
            Case filter_item.enumOperator.opLessThan
              sb.Append(" < ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opLessThanOrEqualTo
              sb.Append(" <= ")
              sb.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            ' SQLiteEscLike escapes backslash, % and _, and wraps the value in %, which makes this
            ' a contains-match: "a_b" becomes "%a\_b%". The ESCAPE clause declares the backslash
            ' as the escape character for that pattern.
            Case filter_item.enumOperator.opLike
              sb.Append(" LIKE ")
              sb.Append(Me.SQLiteDT(Me.SQLiteEscLike(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string")), FIET))
              sb.Append(" ESCAPE '\' ")
            ' IS NULL ignores Value; with predIsNot the text reads "NOT column IS NULL". An
            ' operator code not listed here leaves just "(column) ".
            Case filter_item.enumOperator.opNull
              sb.Append(" IS NULL ")
          End Select
          sb.Append(") ")

          ' Any code other than lgopAnd or lgopOr appends nothing, which is what ends the WHERE
          ' clause.
          Select Case FILO
            Case filter_item.enumLogicalOperator.lgopAnd
              sb.Append("AND ")
            Case filter_item.enumLogicalOperator.lgopOr
              sb.Append("OR ")
          End Select
        Next
        '######################################################

        'Return the event count result.
        loc_noexec_sql_command = sb.ToString
        strSelectFields = Nothing
        sb = Nothing
        ' sEventName is the first item's table name. The finished COUNT statement runs against the
        ' event store.
        ret = GetEventCountEx(sEventName, loc_noexec_sql_command, EventCount)
        Return ret

      End If 'events.Count
    End If 'Custom Event

  End Function

  ''' <summary>
  ''' Returns the total number of events in a data store.
  ''' </summary>
  ''' <param name="SQL">SQL statement that, when executed against the data store, will return the total number of events.</param>
  ''' <param name="EventCount">Contains the number of events.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventCountEx(ByVal sEventName As String, ByVal SQL As String, ByRef EventCount As UInteger) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    DTBL = New DataTable
    Try
      ret = dbEvent.Exec(SQL, DTBL)
    Catch ex As app_exception
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & SQL & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & SQL & "]"
      End If
      Me.PushError(ex)
      DTBL = Nothing
      EventCount = 0
      Return ERROR_OCCURRED
    End Try

    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(41, "No events match the filter criteria.", app_exception.errSeverity.Warning))
      DTBL = Nothing
      EventCount = 0
      Return ERROR_OCCURRED
    Else
      ' A NULL count comes back as Nothing, which the UInteger receives as 0.
      EventCount = SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "uint32")
      Return SUCCESS
    End If
  End Function

  ''' <summary>
  ''' Returns the number of lookup values for a given event field.
  ''' </summary>
  Public Function GetEventFieldLookupDataCount(ByVal ETID As UInteger, ByVal EFID As UInteger, ByRef iLookupCount As UInteger) As UInteger
    Dim DTBL_ET As DataTable
    Dim DTBL_EF As DataTable
    Dim ret As UInteger
    Dim loc_exec_sql_command As String
    Dim loc_event_name As String
    Dim loc_field_name As String
    Dim loc_filter_contains_enum_values As Boolean
    Dim DTBL_ENUM As DataTable
    Dim sField As String
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain the event field list for the specified event (ETID)
    DTBL_EF = New DataTable
    loc_exec_sql_command = "SELECT FieldName, EFEnum, SQLName FROM EventField WHERE ETID=" & ETID & " AND EFID=" & EFID
    Try
      ret = dbSystem.Exec(loc_exec_sql_command, DTBL_EF)
    Catch ex As app_exception
      'Attach the sql command string if others have not done so yet
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
      End If
      Me.PushError(ex)
      iLookupCount = 0
      DTBL_EF = Nothing
      Return ERROR_OCCURRED
    End Try

    'Obtain the event type list for populating the event (ETID) drop-down box
    DTBL_ET = New DataTable
    ' This query runs before the EventField row count is checked, and its first row is read later
    ' without its own check, so ETID is expected to exist.
    loc_exec_sql_command = "SELECT SQLName FROM EventType WHERE ETID=" & ETID
    Try
      ret = dbSystem.Exec(loc_exec_sql_command, DTBL_ET)
    Catch ex As app_exception
      'Attach the sql command string if others have not done so yet
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
      End If
      Me.PushError(ex)
      iLookupCount = 0
      DTBL_ET = Nothing
      Return ERROR_OCCURRED
    End Try

    ' An unknown ETID/EFID pair is reported with code 41, the same warning used for empty event
    ' queries.
    If DTBL_EF.Rows.Count = 0 Then
      Me.PushError(New app_exception(41, "No events match the filter criteria.", app_exception.errSeverity.Warning))
      iLookupCount = 0
      DTBL_EF = Nothing
      Return ERROR_OCCURRED
    Else
      'Populate filter name
      loc_field_name = SafeCast(DTBL_EF.Rows(0)(0), DTBL_EF.Rows(0).IsNull(0), "string")
      sField = SafeCast(DTBL_EF.Rows(0)(2), DTBL_EF.Rows(0).IsNull(2), "string")

      'Populate event name
      loc_event_name = SafeCast(DTBL_ET.Rows(0)(0), DTBL_ET.Rows(0).IsNull(0), "string")
      loc_filter_contains_enum_values = SafeCast(DTBL_EF.Rows(0)(1), DTBL_EF.Rows(0).IsNull(1), "boolean")

      'Get all events associated with the specified filter
      DTBL_ENUM = New DataTable
      ' A NULL EFEnum comes back as Nothing, which reads as False and takes the event-store
      ' branch.
      If loc_filter_contains_enum_values = True Then
        'Filter is based on event field enum values (already available in db_system)
        loc_exec_sql_command = "SELECT COUNT(EnumValue) FROM EventFieldEnum WHERE ETID=" & ETID & " AND EFID=" & EFID
        Try
          ret = dbSystem.Exec(loc_exec_sql_command, DTBL_ENUM)
        Catch ex As app_exception
          'Attach the sql command string if others have not done so yet
          If ex.InnerErrorFlag = True Then
            ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
          Else
            ex.InnerErrorFlag = True
            ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
          End If
          Me.PushError(ex)
          iLookupCount = 0
          DTBL_ENUM = Nothing
          DTBL_EF = Nothing
          Return ERROR_OCCURRED
        End Try
        ' COUNT returns one row even when nothing matches, so row 0 exists and an enum field
        ' without values yields 0.
        iLookupCount = SafeCast(DTBL_ENUM.Rows(0)(0), DTBL_ENUM.Rows(0).IsNull(0), "uint32")
        DTBL_ENUM = Nothing
        DTBL_EF = Nothing
        Return SUCCESS

      Else
        'Filter is based on user-defined (non-enum) values (available in db_event)
        'Build the select statement for the data table that will be returned
        loc_exec_sql_command = "SELECT COUNT(" & sField & ") FROM " & loc_event_name
        Try
          ' COUNT(column) counts only non-NULL values, so events with an empty field are left out
          ' and repeated values are counted once per event.
          ret = dbEvent.Exec(loc_exec_sql_command, DTBL_ENUM)
        Catch ex As app_exception
          'Attach the sql command string if others have not done so yet
          If ex.InnerErrorFlag = True Then
            ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
          Else
            ex.InnerErrorFlag = True
            ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
          End If
          Me.PushError(ex)
          iLookupCount = 0
          DTBL_ENUM = Nothing
          DTBL_EF = Nothing
          Return ERROR_OCCURRED
        End Try
        iLookupCount = SafeCast(DTBL_ENUM.Rows(0)(0), DTBL_ENUM.Rows(0).IsNull(0), "uint32")
        DTBL_ENUM = Nothing
        DTBL_EF = Nothing
        Return SUCCESS
      End If
    End If

  End Function

  ''' <summary>
  ''' Returns the EFDTID of one ETID/EFID field. The first row is read without a count check, so the
  ''' pair is expected to exist. EFDTID is left unchanged when the query fails.
  ''' </summary>
  Public Function GetEventFieldDataType(ByVal ETID As UInteger, ByVal EFID As UInteger, ByRef EFDTID As UInteger) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger
    Dim loc_exec_sql_command As String

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain the event field list for the specified event (ETID)
    DTBL = New DataTable
    loc_exec_sql_command = "SELECT EFDTID FROM EventField WHERE ETID=" & ETID & " AND EFID=" & EFID
    Try
      ret = dbSystem.Exec(loc_exec_sql_command, DTBL)
    Catch ex As app_exception
      'Attach the sql command string if others have not done so yet
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
      End If
      Me.PushError(ex)
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try

    EFDTID = SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "uint32")
    Return SUCCESS
  End Function

  ''' <summary>
  ''' Obtains the lookup values of a given event field, returning records offset 
  ''' by a specified number of records.  Returns a maximum of n records.
  ''' </summary>
  ''' <param name="offset">Specifies the offset from the beginning of the recordset to return as the first record.</param>
  ''' <param name="n">Specifies the total number of records to return.</param>
  ''' <param name="RecordCount">Total number of records that the query found.</param>
  ''' <param name="DTBL">Data table containing the requested values.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEventFieldLookupData(ByVal ETID As UInteger, ByVal EFID As UInteger, ByVal offset As UInteger, ByVal n As UInteger, ByRef DTBL As DataTable, ByRef RecordCount As UInteger) As UInteger
    Dim DTBL_ET As DataTable
    Dim DTBL_EF As DataTable
    Dim ret As UInteger
    Dim loc_exec_sql_command As String
    Dim loc_event_name As String
    Dim loc_field_name As String
    Dim loc_field_name_sql As String
    Dim DTBL_FINAL As DataTable
    Dim loc_filter_contains_enum_values As Boolean
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain the event field list for the specified event (ETID)
    DTBL_EF = New DataTable
    ' EFDTID is selected as index 3 alongside FieldName, EFEnum and SQLName.
    loc_exec_sql_command = "SELECT FieldName, EFEnum, SQLName, EFDTID FROM EventField WHERE ETID=" & ETID & " AND EFID=" & EFID
    Try
      ret = dbSystem.Exec(loc_exec_sql_command, DTBL_EF)
    Catch ex As app_exception
      'Attach the sql command string if others have not done so yet
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
      End If
      Me.PushError(ex)
      DTBL = Nothing
      DTBL_EF = Nothing
      Return ERROR_OCCURRED
    End Try

    'Obtain the event type list for populating the event (ETID) drop-down box
    DTBL_ET = New DataTable
    loc_exec_sql_command = "SELECT SQLName FROM EventType WHERE ETID=" & ETID
    Try
      ret = dbSystem.Exec(loc_exec_sql_command, DTBL_ET)
    Catch ex As app_exception
      'Attach the sql command string if others have not done so yet
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
      End If
      Me.PushError(ex)
      DTBL = Nothing
      DTBL_ET = Nothing
      Return ERROR_OCCURRED
    End Try

    If DTBL_EF.Rows.Count = 0 Then
      Me.PushError(New app_exception(41, "No events match the filter criteria.", app_exception.errSeverity.Warning))
      DTBL = Nothing
      DTBL_EF = Nothing
      Return ERROR_OCCURRED
    Else
      'Populate filter name
      loc_field_name = SafeCast(DTBL_EF.Rows(0)(0), DTBL_EF.Rows(0).IsNull(0), "string")
      loc_field_name_sql = SafeCast(DTBL_EF.Rows(0)(2), DTBL_EF.Rows(0).IsNull(2), "string")

      'Populate event name
      loc_event_name = SafeCast(DTBL_ET.Rows(0)(0), DTBL_ET.Rows(0).IsNull(0), "string")
      ' A NULL EFEnum reads as False here as well and takes the event-store branch.
      loc_filter_contains_enum_values = SafeCast(DTBL_EF.Rows(0)(1), DTBL_EF.Rows(0).IsNull(1), "boolean")
      Dim eFieldType As UInteger = SafeCast(DTBL_EF.Rows(0)(3), DTBL_EF.Rows(0).IsNull(3), "uint32")

      'Build the final data table
      DTBL_FINAL = New DataTable(loc_field_name)        'Setting the title of the table at this point determines the field name in the first column
      ' Column order matters: reader values are copied by position, so the first value lands in
      ' "Value" and the second in the FieldName column.
      DTBL_FINAL.Columns.Add("Value", System.Type.GetType("System.String"))
      DTBL_FINAL.Columns.Add(loc_field_name, System.Type.GetType("System.String"))

      'initialize our counters
      Dim nRecordCount As UInteger = 0    'Total number of total records

      'Get all events associated with the specified filter
      If loc_filter_contains_enum_values = True Then
        'DTBL_FINAL will contain the raw data fields
        Try
          'Filter is based on event field enum values (already available in db_system)
          loc_exec_sql_command = "SELECT EnumValue, EnumText FROM EventFieldEnum WHERE ETID=" & ETID & " AND EFID=" & EFID

          'Define command and reader objects
          Dim sqlCmd As New SqlCeCommand(loc_exec_sql_command, dbSystem.m_db)
          ' A reader lets the loops below stop after offset + n rows instead of loading the whole
          ' result into a table.
          Dim sqlRead As SqlCeDataReader = sqlCmd.ExecuteReader

          'Leap forward into the recordset
          Dim bRead As Boolean
          ' Skip loop: it reads and counts rows until offset are counted or the reader runs out,
          ' and a final Read that returns False is counted too. For example, offset 20 over 50
          ' rows stops at nRecordCount 20, and the next Read returns the 21st row.
          If offset > 0 Then
            Do
              bRead = sqlRead.Read
              nRecordCount = CType(nRecordCount + 1, UInteger)
            Loop Until bRead = False Or nRecordCount = offset
          End If

          'Obtain the first row
          Dim rowARRY(0) As Object
          ' No row at the requested offset still returns SUCCESS, with a single "No events found."
          ' row in the Value column. RecordCount is then one above the reads counted while
          ' skipping.
          If sqlRead.Read = False Then
            'No more events
            rowARRY(0) = "No events found."
            DTBL_FINAL.Rows.Add(rowARRY)
            DTBL = DTBL_FINAL
            RecordCount = CType(nRecordCount + 1, UInteger)
            sqlRead.Close()
            sqlCmd.Dispose()
            Return SUCCESS
          Else
            'Obtain the rest of the events
            nRecordCount = CType(nRecordCount + 1, UInteger)
            ' Resized to the reader's field count (two here, EnumValue and EnumText) before
            ' GetValues fills it. The array is reused for every row; Rows.Add copies its values,
            ' so later reads do not change earlier rows.
            ReDim rowARRY(sqlRead.FieldCount - 1)
            sqlRead.GetValues(rowARRY)
            ' The loop below copies rows while fewer than offset + n have been counted. VB's And
            ' evaluates both operands, so Read is also called on the test that ends the loop. With
            ' offset 20 and n 10, rows 21 to 30 are copied and nRecordCount ends at 30; with n 0,
            ' only the first row is kept.
            DTBL_FINAL.Rows.Add(rowARRY)

            'Read the records
            Do While nRecordCount < (offset + n) And sqlRead.Read
              nRecordCount = CType(nRecordCount + 1, UInteger)
              sqlRead.GetValues(rowARRY)
              DTBL_FINAL.Rows.Add(rowARRY)
            Loop

            ' In this branch RecordCount is nRecordCount itself, 30 in the example above, whereas
            ' the event-store branch below reports nRecordCount + 1.
            RecordCount = nRecordCount
          End If
          sqlRead.Close()
          sqlCmd.Dispose()

        Catch ex As app_exception
          'Attach the sql command string if others have not done so yet
          If ex.InnerErrorFlag = True Then
            ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
          Else
            ex.InnerErrorFlag = True
            ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
          End If
          ' This Try catches only app_exception. Exceptions raised by SqlCeCommand or the reader
          ' are not handled in this method and reach the caller.
          Me.PushError(ex)
          DTBL = Nothing
          DTBL_EF = Nothing
          Return ERROR_OCCURRED

        End Try

        DTBL = DTBL_FINAL
        DTBL_EF = Nothing
        Return SUCCESS

      Else
        'DTBL_FINAL will contain the raw data fields
        Try
          'Filter is based on user-defined (non-enum) values (available in db_event)
          'Build the select statement for the data table that will be returned
          loc_exec_sql_command = "SELECT " & loc_field_name_sql & " FROM " & loc_event_name

          ' Selects only the field's SQL column from the event type's table in the event store,
          ' without DISTINCT or ORDER BY. Repeated values appear once per event, in the order the
          ' store returns them.
          Dim sqlCmd As New SqlCeCommand(loc_exec_sql_command, dbEvent.m_db)
          ' The skip loop below uses AndAlso, so it stops reading as soon as offset rows are
          ' counted, and a failed Read is not counted: offset 3 consumes exactly three rows.
          Dim sqlRead As SqlCeDataReader = sqlCmd.ExecuteReader

          'Leap forward into the recordset
          Do While nRecordCount < offset AndAlso sqlRead.Read
            nRecordCount = CType(nRecordCount + 1, UInteger)
          Loop

          'Obtain the first row
          Dim rowARRY() As Object
          ' Unlike the enum branch, an empty page is an error here: warning 73, the placeholder
          ' table and ERROR_OCCURRED.
          If sqlRead.Read = False Then
            'No more events
            PushError(New app_exception(73, "No events found.", app_exception.errSeverity.Warning))
            DTBL_FINAL = Nothing
            DTBL = GetEmptyDataTable()
            sqlRead.Close()
            sqlCmd.Dispose()
            Return ERROR_OCCURRED
          Else
            'Obtain the rest of the events
            nRecordCount = CType(nRecordCount + 1, UInteger)
            ' ReDim to FieldCount gives FieldCount + 1 slots. With the single selected column that
            ' is 2, which leaves index 1 free for the copy of the value made next, so both table
            ' columns are filled.
            ReDim rowARRY(sqlRead.FieldCount)
            sqlRead.GetValues(rowARRY)
            rowARRY(1) = rowARRY(0)   'Duplicate the description field as the value field, so both fields have the same value
                                      'this will cause all the records to appear in the dropdown list box.
            DTBL_FINAL.Rows.Add(rowARRY)

            'Read the records
            Do While nRecordCount < (offset + n) And sqlRead.Read
              nRecordCount = CType(nRecordCount + 1, UInteger)
              sqlRead.GetValues(rowARRY)
              rowARRY(1) = rowARRY(0)   'Duplicate the description field as the value field, so both fields have the same value
                                        'this will cause all the records to appear in the dropdown list box.
              DTBL_FINAL.Rows.Add(rowARRY)
            Loop

            ' RecordCount is one above the rows counted: offset 20 and n 10 with enough data give
            ' 31.
            RecordCount = CType(nRecordCount + 1, UInteger)
          End If
          sqlRead.Close()
          sqlCmd.Dispose()

        Catch ex As app_exception
          'Attach the sql command string if others have not done so yet
          If ex.InnerErrorFlag = True Then
            ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & loc_exec_sql_command & "]"
          Else
            ex.InnerErrorFlag = True
            ex.InnerErrorDescription = "[SQL: " & loc_exec_sql_command & "]"
          End If
          Me.PushError(ex)
          DTBL = Nothing
          DTBL_EF = Nothing
          Return ERROR_OCCURRED

        End Try

        DTBL = DTBL_FINAL
        DTBL_EF = Nothing
        Return SUCCESS

      End If
    End If

  End Function 'GetEventFieldLookupData

  ''' <summary>
  ''' Obtains a list of events associated with a given filter, returning records offset 
  ''' by a specified number of records.  Returns a maximum of n records.
  ''' </summary>
  ''' <param name="offset">Specifies the offset from the beginning of the recordset to return as the first record.</param>
  ''' <param name="n">Specifies the total number of records to return.</param>
  ''' <param name="RecordCount">Total number of records that the query found.</param>
  ''' <param name="DTBL">Data table containing the requested events.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetEvents(ByVal UID As UInteger, ByVal FID As UInteger, ByVal offset As UInteger, ByVal n As UInteger, ByRef DTBL As DataTable, ByRef RecordCount As UInteger) As UInteger
    Dim ret As UInteger
    Dim i As Integer
    Dim DTBL_F As DataTable
    Dim loc_noexec_sql_command As String
    Dim loc_filter_name As String

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain filter from db
    DTBL_F = New DataTable
    Try
      ret = dbSystem.Exec("SELECT Custom, CustomSQL, DefaultETID FROM Filter WHERE UID=" & UID & " AND FID=" & FID, DTBL_F)
    Catch ex As app_exception
      Me.PushError(ex)
      DTBL_F = Nothing
      DTBL = GetEmptyDataTable()
      Return ERROR_OCCURRED
    End Try
    If DTBL_F.Rows.Count = 0 Then
      Me.PushError(New app_exception(5, "Requested filter not found.", app_exception.errSeverity.Critical))
      DTBL_F = Nothing
      DTBL = GetEmptyDataTable()
      Return ERROR_OCCURRED
    End If

    'Obtain the events
    If SafeCast(DTBL_F.Rows(0)(0), DTBL_F.Rows(0).IsNull(0), "boolean") = True Then
      'Custom Event
      If UID = 0 Then
        'Get default administrator custom event
        loc_filter_name = "KiwiSyslogEvent"
      Else
        'Get custom event
        loc_filter_name = "Custom Event"
      End If
      ' UID 0 only changes the name given to the result table. GetEventsEx appends " ORDER BY EID
      ' DESC" to CustomSQL, so the statement has to select from a table with an EID column and end
      ' without its own ORDER BY.
      ret = Me.GetEventsEx(loc_filter_name, SafeCast(DTBL_F.Rows(0)(1), DTBL_F.Rows(0).IsNull(1), "string"), offset, n, DTBL, RecordCount)
      Return ret

    Else
      'Create filter
      'Begin building the query string
      Dim sb_filter2 As New System.Text.StringBuilder
      Dim events As New DataTable
      Try
        ret = dbSystem.Exec("SELECT EventType.SQLName, " & _
                      "EventType.EventName, " & _
                      "EventField.SQLName, " & _
                      "FilterItem.ValuePredicate, " & _
                      "FilterItem.ValueOperator, " & _
                      "FilterItem.LogicalOperator, " & _
                      "FilterItem.Value, " & _
                      "FilterItem.ValueEx, " & _
                      "EventField.EFDTID, " & _
                      "FilterItem.ETID " & _
                      "FROM FilterItem, EventField, EventType " & _
                      "WHERE FilterItem.UID=" & UID & " AND FilterItem.FID=" & FID & " " & _
                      "AND FilterItem.ETID=EventField.ETID " & _
                      "AND FilterItem.EFID=EventField.EFID " & _
                      "AND EventField.ETID=EventType.ETID " & _
                      "ORDER BY FilterItem.FIID", events)
      Catch ex As app_exception
        Me.PushError(ex)
        events = Nothing
        DTBL = GetEmptyDataTable()
        Return ERROR_OCCURRED
      End Try

      'verify we have something to do
      If events.Rows.Count = 0 Then
        'No filter items
        Dim qETID As UInteger
        Dim DTBL2 As DataTable
        Dim sql_command As String
        sql_command = Nothing

        'Get the default Event Type in the filter
        qETID = SafeCast(DTBL_F.Rows(0)(2), DTBL_F.Rows(0).IsNull(2), "uint32")

        'Obtain the SQLName of the event type
        DTBL2 = New DataTable
        Try
          ' The default event type's SQLName becomes both the FROM table and the result table's
          ' name. Row 0 is read without a check, so DefaultETID is expected to exist.
          ret = dbSystem.Exec("SELECT SQLName FROM EventType WHERE ETID=" & qETID, DTBL2)
        Catch ex As app_exception
          Me.PushError(ex)
          DTBL = GetEmptyDataTable()
          DTBL2 = Nothing
          Return ERROR_OCCURRED
        End Try
        loc_filter_name = SafeCast(DTBL2.Rows(0)(0), DTBL2.Rows(0).IsNull(0), "string")

        '######################################################
        'Build the field select list
        Dim strSelectFields As New System.Text.StringBuilder
        Dim event_fields As New DataTable
        Try
          ret = dbSystem.Exec("SELECT SQLName, FieldName FROM EventField WHERE ETID=" & qETID, event_fields)
        Catch ex As app_exception
          Me.PushError(ex)
          DTBL = GetEmptyDataTable()
          event_fields = Nothing
          Return ERROR_OCCURRED
        End Try
        ' Each field is selected as "SQLName AS [FieldName]", so result columns carry the display
        ' names; the square brackets admit names containing spaces.
        For i = 0 To event_fields.Rows.Count - 1
          If strSelectFields.ToString <> vbNullString Then
            strSelectFields.Append(", ")
          End If
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(0), event_fields.Rows(i).IsNull(0), "string"))
          strSelectFields.Append(" AS [")
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(1), event_fields.Rows(i).IsNull(1), "string"))
          strSelectFields.Append("]")
        Next
        event_fields = Nothing
        '######################################################

        sql_command = "SELECT " & strSelectFields.ToString & " FROM " & loc_filter_name
        ' GetEventsEx appends ORDER BY EID DESC to this statement, so the event table needs an EID
        ' column.
        ret = GetEventsEx(loc_filter_name, sql_command, offset, n, DTBL, RecordCount)
        Return ret

      Else
        'We have to dynamically construct the core select statement
        loc_filter_name = SafeCast(events.Rows(0)(0), events.Rows(0).IsNull(0), "string")

        '######################################################
        'Build the field select list
        Dim strSelectFields As New System.Text.StringBuilder
        Dim event_fields As New DataTable
        Try
          ' As in GetEventCount, the field list and the FROM table both come from the first item's
          ' event type (join columns 9 and 0).
          ret = dbSystem.Exec("SELECT SQLName, FieldName FROM EventField WHERE ETID=" & SafeCast(events.Rows(0)(9), events.Rows(0).IsNull(9), "uint32"), event_fields)
        Catch ex As app_exception
          Me.PushError(ex)
          DTBL_F = Nothing
          DTBL = GetEmptyDataTable()
          Return ERROR_OCCURRED
        End Try
        For i = 0 To event_fields.Rows.Count - 1
          If strSelectFields.ToString <> vbNullString Then
            strSelectFields.Append(", ")
          End If
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(0), event_fields.Rows(i).IsNull(0), "string"))
          strSelectFields.Append(" AS [")
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(1), event_fields.Rows(i).IsNull(1), "string"))
          strSelectFields.Append("]")
        Next
        event_fields = Nothing
        '######################################################

        '######################################################
        'Build the filter criteria

        'Begin our query string
        sb_filter2.Append("SELECT ")
        sb_filter2.Append(strSelectFields.ToString())
        sb_filter2.Append(" FROM ")
        sb_filter2.Append(loc_filter_name)
        sb_filter2.Append(" WHERE ")

        'Loop through each filter item
        Dim FIET As event_field.enumFieldType    'Data type of the filteritem's event field
        Dim FIVP As filter_item.enumPredicate   'Value predicate flag of the filteritem
        Dim FIVO As filter_item.enumOperator    'Value operator type of the filteritem
        Dim FILO As filter_item.enumLogicalOperator     'Char that trails this filter item
        ' Conditions are appended in FIID order, each as "(…) " followed by its logical operator.
        ' An item on column Host with opLike and value "ab" gives "(Host LIKE '%ab%' ESCAPE '\' )
        ' ". The clause has no grouping beyond each item's own parentheses, so mixed AND and OR
        ' follow SQL precedence, AND before OR.
        For i = 0 To events.Rows.Count - 1
          'Pick off some filter items
          FIET = SafeCast(events.Rows(i)(8), events.Rows(i).IsNull(8), "uint32")
          FIVP = SafeCast(events.Rows(i)(3), events.Rows(i).IsNull(3), "uint32")
          FIVO = SafeCast(events.Rows(i)(4), events.Rows(i).IsNull(4), "uint32")
          FILO = SafeCast(events.Rows(i)(5), events.Rows(i).IsNull(5), "uint32")

          'Create the filter items condition
          sb_filter2.Append("(")
          If FIVP = filter_item.enumPredicate.predIsNot Then
            sb_filter2.Append("NOT ")
          End If
          sb_filter2.Append(SafeCast(events.Rows(i)(2), events.Rows(i).IsNull(2), "string"))
          Select Case FIVO
            Case filter_item.enumOperator.opBetween
              sb_filter2.Append(" BETWEEN ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
              sb_filter2.Append(" AND ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(7), events.Rows(i).IsNull(7), "string"), FIET))
            Case filter_item.enumOperator.opEqualTo
              sb_filter2.Append(" = ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opGreaterThan
              sb_filter2.Append(" > ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opGreaterThanOrEqualTo
              sb_filter2.Append(" >= ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opInTheList
              sb_filter2.Append(" IN(")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
              sb_filter2.Append(") ")
            Case filter_item.enumOperator.opLessThan
              sb_filter2.Append(" < ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opLessThanOrEqualTo
              sb_filter2.Append(" <= ")
              sb_filter2.Append(Me.SQLiteDT(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string"), FIET))
            Case filter_item.enumOperator.opLike
              sb_filter2.Append(" LIKE ")
              sb_filter2.Append(Me.SQLiteDT(Me.SQLiteEscLike(SafeCast(events.Rows(i)(6), events.Rows(i).IsNull(6), "string")), FIET))
              sb_filter2.Append(" ESCAPE '\' ")
            Case filter_item.enumOperator.opNull
              sb_filter2.Append(" IS NULL ")
          End Select
          sb_filter2.Append(") ")

          Select Case FILO
            Case filter_item.enumLogicalOperator.lgopAnd
              sb_filter2.Append("AND ")
            Case filter_item.enumLogicalOperator.lgopOr
              sb_filter2.Append("OR ")
          End Select
        Next
        '######################################################

        'Obtain the event(s)
        loc_noexec_sql_command = sb_filter2.ToString
        strSelectFields = Nothing
        sb_filter2 = Nothing
        ' The first item's table name becomes the DataTable name of the returned page.
        ret = Me.GetEventsEx(loc_filter_name, loc_noexec_sql_command, offset, n, DTBL, RecordCount)
        Return ret

      End If 'events.Count
    End If 'Custom Event

  End Function

  ''' <summary>
  ''' Checks that an unsaved filter object produces a statement the event store accepts. It builds
  ''' the SQL much as GetEvents would, opens a reader on it and closes it at once without reading
  ''' rows. On success sResult receives the SQL text. A statement that fails becomes warning 80 and
  ''' leaves sResult unchanged; failed lookups in the system store set sResult to a short message
  ''' instead.
  ''' </summary>
  Public Function TestFilter(ByVal UID As UInteger, _
                             ByVal FLT As filter, _
                             ByRef sResult As String) As UInteger
    Dim FLTID As UInteger
    Dim ret As UInteger
    Dim loc_filter_name As String 'Event type name

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    FLTID = FLT.FID

    'Create filter
    Dim i As Integer
    Dim sb_filter2 As New System.Text.StringBuilder
    ' A custom filter is tested as its CustomSQL text alone, without the ORDER BY EID DESC that
    ' GetEventsEx adds.
    If FLT.Custom = True Then
      'Custom filter
      loc_filter_name = "Custom Event"
      sb_filter2.Append(FLT.CustomSQL)

    Else
      'Created Filter
      If FLT.items.Count = 0 Then
        'No filter items
        Dim qETID As UInteger
        ' Without items, the statement is the same SELECT that GetEvents builds for a filter
        ' without items, taken from DefaultETID.
        Dim DTBL2 As DataTable

        'Get the default Event Type in the filter
        qETID = FLT.DefaultETID

        'Obtain the SQLName of the event type
        DTBL2 = New DataTable
        Try
          ret = dbSystem.Exec("SELECT SQLName FROM EventType WHERE ETID=" & qETID, DTBL2)
        Catch ex As app_exception
          Me.PushError(ex)
          sResult = "Could not obtain event type name."
          DTBL2 = Nothing
          Return ERROR_OCCURRED
        End Try

        ' Row 0 is read without a check, so DefaultETID is expected to name an existing event
        ' type.
        loc_filter_name = SafeCast(DTBL2.Rows(0)(0), DTBL2.Rows(0).IsNull(0), "string")

        '######################################################
        'Build the field select list
        Dim strSelectFields As New System.Text.StringBuilder
        Dim event_fields As New DataTable
        Try
          ret = dbSystem.Exec("SELECT SQLName, FieldName FROM EventField WHERE ETID=" & qETID, event_fields)
        Catch ex As app_exception
          Me.PushError(ex)
          sResult = "Could not obtain event field names."
          event_fields = Nothing
          Return ERROR_OCCURRED
        End Try
        For i = 0 To event_fields.Rows.Count - 1
          If strSelectFields.ToString <> vbNullString Then
            strSelectFields.Append(", ")
          End If
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(0), event_fields.Rows(i).IsNull(0), "string"))
          strSelectFields.Append(" AS [")
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(1), event_fields.Rows(i).IsNull(1), "string"))
          strSelectFields.Append("]")
        Next
        event_fields = Nothing
        '######################################################
        sb_filter2.Append("SELECT " + strSelectFields.ToString + " FROM " + loc_filter_name)

      Else
        'We have to dynamically construct the core select statement
        Dim loc_ETID As UInteger
        Dim DTBL2 As DataTable
        Dim loc_EFDTE As event_field.enumFieldType

        '######################################################
        'Get the event type name
        loc_ETID = FLT.DefaultETID
        ' Unlike GetEvents, which takes the table from the first item's event type, this path uses
        ' FLT.DefaultETID for both the FROM table and the select list. The items are therefore
        ' expected to belong to that event type.
        DTBL2 = New DataTable
        Try
          ret = dbSystem.Exec("SELECT SQLName FROM EventType WHERE ETID=" & loc_ETID, DTBL2)
        Catch ex As app_exception
          Me.PushError(ex)
          sResult = "Could not obtain event type name."
          DTBL2 = Nothing
          Return ERROR_OCCURRED
        End Try
        loc_filter_name = SafeCast(DTBL2.Rows(0)(0), DTBL2.Rows(0).IsNull(0), "string")

        'Build the field select list
        Dim strSelectFields As New System.Text.StringBuilder
        Dim event_fields As New DataTable
        Try
          ret = dbSystem.Exec("SELECT SQLName, FieldName FROM EventField WHERE ETID=" & loc_ETID, event_fields)
        Catch ex As app_exception
          Me.PushError(ex)
          event_fields = Nothing
          sResult = "Could not obtain event field names."
          Return ERROR_OCCURRED
        End Try
        For i = 0 To event_fields.Rows.Count - 1
          If strSelectFields.ToString <> vbNullString Then
            strSelectFields.Append(", ")
          End If
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(0), event_fields.Rows(i).IsNull(0), "string"))
          strSelectFields.Append(" AS [")
          strSelectFields.Append(SafeCast(event_fields.Rows(i)(1), event_fields.Rows(i).IsNull(1), "string"))
          strSelectFields.Append("]")
        Next
        event_fields = Nothing
        '######################################################

        '######################################################
        'Build the filter criteria
        Dim FIVP As filter_item.enumPredicate   'Value predicate flag of the filteritem
        Dim FIVO As filter_item.enumOperator    'Value operator type of the filteritem
        Dim FILO As filter_item.enumLogicalOperator     'Char that trails this filter item

        'Begin our query string
        sb_filter2.Append("SELECT ")
        sb_filter2.Append(strSelectFields.ToString())
        sb_filter2.Append(" FROM ")
        sb_filter2.Append(loc_filter_name)
        sb_filter2.Append(" WHERE ")

        'Loop through each filter item
        For Each myFI As filter_item In FLT.items
          'Get the appropriate event field info
          Try
            ' Each item's EFDTID and SQL column are looked up one by one because the in-memory
            ' items carry only ETID and EFID; row 0 of the result supplies both.
            ret = dbSystem.Exec("SELECT EFDTID, SQLName " & _
                          " FROM EventField WHERE ETID=" & myFI.ETID & _
                          " AND EFID=" & myFI.EFID, event_fields)
          Catch ex As app_exception
            Me.PushError(ex)
            event_fields = Nothing
            sResult = "Could not obtain event field names."
            Return ERROR_OCCURRED
          End Try

          'Pick off some filter items
          loc_EFDTE = SafeCast(event_fields.Rows(0)(0), event_fields.Rows(0).IsNull(0), "uint32")
          ' The codes come from the item object rather than the database, so edits that have not
          ' been saved are what gets tested.
          FIVP = myFI.ValuePredicate
          FIVO = myFI.ValueOperator
          FILO = myFI.LogicalOperator

          'Create the filter items condition
          sb_filter2.Append("(")
          If FIVP = filter_item.enumPredicate.predIsNot Then
            sb_filter2.Append("NOT ")
          End If
          sb_filter2.Append(SafeCast(event_fields.Rows(0)(1), event_fields.Rows(0).IsNull(1), "string"))
          ' Same operator-to-SQL mapping as in GetEvents and GetEventCount.
          Select Case FIVO
            Case filter_item.enumOperator.opBetween
              sb_filter2.Append(" BETWEEN ")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
              sb_filter2.Append(" AND ")
              sb_filter2.Append(Me.SQLiteDT(myFI.ValueEx, loc_EFDTE))
            Case filter_item.enumOperator.opEqualTo
              sb_filter2.Append(" = ")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
            Case filter_item.enumOperator.opGreaterThan
              sb_filter2.Append(" > ")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
            Case filter_item.enumOperator.opGreaterThanOrEqualTo
              sb_filter2.Append(" >= ")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
            Case filter_item.enumOperator.opInTheList
              sb_filter2.Append(" IN(")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
              sb_filter2.Append(") ")
            Case filter_item.enumOperator.opLessThan
              sb_filter2.Append(" < ")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
            Case filter_item.enumOperator.opLessThanOrEqualTo
              sb_filter2.Append(" <= ")
              sb_filter2.Append(Me.SQLiteDT(myFI.Value, loc_EFDTE))
            Case filter_item.enumOperator.opLike
              sb_filter2.Append(" LIKE ")
              sb_filter2.Append(Me.SQLiteDT(Me.SQLiteEscLike(myFI.Value), loc_EFDTE))
              sb_filter2.Append(" ESCAPE '\' ")
            Case filter_item.enumOperator.opNull
              sb_filter2.Append(" IS NULL ")
          End Select
          sb_filter2.Append(") ")

          Select Case FILO
            Case filter_item.enumLogicalOperator.lgopAnd
              sb_filter2.Append("AND ")
            Case filter_item.enumLogicalOperator.lgopOr
              sb_filter2.Append("OR ")
          End Select
        Next
        strSelectFields = Nothing
      End If
    End If

    'Test the filter
    Try
      ' The reader is opened only to make the event store parse and run the statement. Any
      ' exception, not just app_exception, becomes warning 80, and the exception's own message is
      ' not kept.
      Dim sqlCmd As New SqlCeCommand(sb_filter2.ToString, dbEvent.m_db)
      Dim sqlRead As SqlCeDataReader = sqlCmd.ExecuteReader
      sqlRead.Close()
      sqlCmd.Dispose()
    Catch ex As Exception
      Me.PushError(New app_exception(80, "SQL error in query.", app_exception.errSeverity.Warning))
      Return ERROR_OCCURRED
    End Try
    ' sResult receives the text only after the statement ran without an exception.
    sResult = sb_filter2.ToString
    Return SUCCESS

  End Function

  ''' <summary>
  ''' Obtains a list of events associated with a given filter, returning records offset 
  ''' by a specified number of records.  Returns a maximum of n records.
  ''' </summary>
  ''' <param name="offset">Specifies the offset from the beginning of the recordset to return as the first record.</param>
  ''' <param name="n">Specifies the total number of records to return.</param>
  ''' <param name="RecordCount">Total number of records that the query found.</param>
  ''' <param name="DTBL">Data table containing the requested events.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Private Function GetEventsEx(ByVal sEventName As String, ByVal sql As String, ByVal offset As UInteger, ByVal n As UInteger, ByRef DTBL As DataTable, ByRef RecordCount As UInteger) As UInteger
    Dim DTBL_FINAL As DataTable
    Dim x As Integer
    Dim nRecordCount As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    nRecordCount = 0
    DTBL_FINAL = New DataTable
    Try

      'Define command and reader objects
      Dim sqlCmd As New SqlCeCommand(sql & " ORDER BY EID DESC", dbEvent.m_db)
      ' The clause is concatenated as is, so the statement has to expose EID and must not end with
      ' its own ORDER BY.
      Dim sqlRead As SqlCeDataReader = sqlCmd.ExecuteReader

      'Leap forward into the recordset
      Dim bRead As Boolean
      ' Skip loop: every attempted Read is counted, including one that returns False, and the loop
      ' stops once offset reads are done. Offset 20 over 50 rows leaves nRecordCount at 20. Over 5
      ' rows, the sixth Read fails and nRecordCount ends at 6.
      If offset > 0 Then
        Do
          bRead = sqlRead.Read
          nRecordCount = CType(nRecordCount + 1, UInteger)
        Loop Until bRead = False Or nRecordCount = offset
      End If

      'Obtain the first row
      Dim rowARRY(0) As Object
      ' An empty page still returns SUCCESS. The table gets the reader's columns and a single row
      ' holding "No events found." in the first column, with RecordCount one above the reads
      ' counted while skipping.
      If sqlRead.Read = False Then
        'No more events
        DTBL_FINAL = New DataTable(sEventName)
        For x = 1 To sqlRead.FieldCount
          DTBL_FINAL.Columns.Add(sqlRead.GetName(x - 1), sqlRead.GetFieldType(x - 1))
        Next
        rowARRY(0) = "No events found."
        DTBL_FINAL.Rows.Add(rowARRY)
        DTBL = DTBL_FINAL
        RecordCount = CType(nRecordCount + 1, UInteger)
        sqlRead.Close()
        sqlCmd.Dispose()
        Return SUCCESS
      Else
        'Obtain the rest of the events
        nRecordCount = CType(nRecordCount + 1, UInteger)
        DTBL_FINAL = New DataTable(sEventName)
        ' Columns are created from the reader's schema, so the aliases chosen when the statement
        ' was built become the column names.
        For x = 1 To sqlRead.FieldCount
          DTBL_FINAL.Columns.Add(sqlRead.GetName(x - 1), sqlRead.GetFieldType(x - 1))
        Next
        ' rowARRY is resized to the field count and reused for every row. Rows.Add copies its
        ' values, so overwriting it on the next read leaves earlier rows intact.
        ReDim rowARRY(sqlRead.FieldCount - 1)
        sqlRead.GetValues(rowARRY)
        ' The loop below copies rows while fewer than offset + n have been counted. With offset 20
        ' and n 10 it stops at 30, so the page holds rows 21 to 30. VB's And evaluates both
        ' operands, so Read is also called on the test that ends the loop.
        DTBL_FINAL.Rows.Add(rowARRY)

        'Read the records
        Do While nRecordCount < (offset + n) And sqlRead.Read
          nRecordCount = CType(nRecordCount + 1, UInteger)
          sqlRead.GetValues(rowARRY)
          DTBL_FINAL.Rows.Add(rowARRY)
        Loop

        ' RecordCount is one above the rows counted: 31 in that example. When rows run out
        ' earlier, it is one above the number read: 25 rows with offset 20 give 26.
        RecordCount = CType(nRecordCount + 1, UInteger)

      End If
      sqlRead.Close()
      sqlCmd.Dispose()

    Catch ex As app_exception
      'Attach the sql command string if others have not done so yet
      If ex.InnerErrorFlag = True Then
        ex.InnerErrorDescription = ex.InnerErrorDescription & " [SQL: " & sql & "]"
      Else
        ex.InnerErrorFlag = True
        ex.InnerErrorDescription = "[SQL: " & sql & "]"
      End If
      Me.PushError(ex)
      DTBL_FINAL = Nothing
      DTBL = GetEmptyDataTable()
      Return ERROR_OCCURRED

    Catch ex As Exception
      'The query itself failed, e.g. a custom filter's own SQL
      Me.PushError(New app_exception(3, "Event database general exception.", app_exception.errSeverity.Critical, True, ex.Message & " [SQL: " & sql & "]"))
      DTBL = GetEmptyDataTable()
      Return ERROR_OCCURRED

    End Try

    ' A table without rows becomes warning 41 and the placeholder table.
    If DTBL_FINAL.Rows.Count = 0 Then
      Me.PushError(New app_exception(41, "No events match the filter criteria.", app_exception.errSeverity.Warning))
      DTBL_FINAL = Nothing
      DTBL = GetEmptyDataTable()
      Return ERROR_OCCURRED
    Else
      DTBL = DTBL_FINAL
      Return SUCCESS
    End If

  End Function


#End Region

#Region "User Functions"

  ''' <summary>
  ''' Adds a user.
  ''' </summary>
  ''' <param name="USR">User object structure representing the user to add.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function AddUser(ByRef USR As user) As UInteger
    Dim ret As UInteger
    Dim tmpDataTable As DataTable
    Dim new_UID As UInteger
    Dim loc_noexec_sql_command As String
    Dim tmpEncodedPwd As String
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Ensure the user object is valid
    If USR Is Nothing Then
      Me.PushError(New app_exception(48, "Cannot add user.  Invalid user error.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Obtain next user ID
    tmpDataTable = New DataTable
    Try
      ' MAX over an empty table returns one row holding NULL rather than no row, which is why the
      ' IsNull test below is needed. Compare AddFilter, whose GROUP BY form returns no row.
      ret = dbSystem.Exec("SELECT Max(UID) FROM [User]", tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      USR = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 OrElse tmpDataTable.Rows(0).IsNull(0) Then
      new_UID = 1
    Else
      new_UID = tmpDataTable.Rows(0)(0) + 1
    End If
    tmpDataTable = Nothing

    'Verify a user with the same name does not already exist.
    Try
      ' The name test is plain equality as the store evaluates it, and it runs before BeginTrans.
      ret = dbSystem.Exec("SELECT Name FROM [User] WHERE Name=" & SQLText(USR.Name), tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      USR = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count <> 0 Then
      Me.PushError(New app_exception(49, "Cannot add user.  User name already exists.", app_exception.errSeverity.Critical))
      USR = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End If
    tmpDataTable = Nothing

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Update the user object
    If USR.Password IsNot Nothing Then
      'The next blocks of code is used to create the password hash.
      Dim strPassword As String
      ' SHA-1 yields a 20-byte digest, which app_utility.HexEncoding.ToHexString turns into the
      ' text that is stored.
      Dim cspObject As System.Security.Cryptography.SHA1CryptoServiceProvider

      ' Create an instance of the Crypto Service Provider object
      ' to compute the message digest hash.
      cspObject = New System.Security.Cryptography.SHA1CryptoServiceProvider()
      strPassword = USR.Password
      Dim x As New System.Text.UTF8Encoding()

      ' Convert the input string to a byte[] and compute the hash.
      Dim data() As Byte = cspObject.ComputeHash(x.GetBytes(strPassword))
      ' AuthUser compares the caller's hash string with this stored text, so callers have to hash
      ' the same way and produce the same hex form.
      tmpEncodedPwd = app_utility.HexEncoding.ToHexString(data)

    Else
      ' A Nothing password reaches SQLText and is stored as an empty string, not NULL.
      tmpEncodedPwd = Nothing
    End If
    ' [User] is bracketed because USER is a reserved word in SQL. LastFID and DefaultSize are
    ' written as text through SQLText, matching how GetUser reads them back as strings.
    loc_noexec_sql_command = "INSERT INTO [User] (" & _
                                        "UID, " & _
                                        "UGID, " & _
                                        "Name, " & _
                                        "Password, " & _
                                        "LastFID, " & _
                                        "RefreshRate, " & _
                                        "RowsPerPage, " & _
                                        "URLSense, " & _
                                        "DefaultFont, " & _
                                        "DefaultSize" & _
                                        ") VALUES (" & _
                                        new_UID & ", " & _
                                        USR.UGID & ", " & _
                                        SQLText(USR.Name) & ", " & _
                                        SQLText(tmpEncodedPwd) & ", " & _
                                        SQLText(USR.LastFID) & ", " & _
                                        USR.RefreshRate & ", " & _
                                        USR.RowsPerPage & ", " & _
                                        SQLBool(USR.URLSense) & ", " & _
                                        SQLText(USR.DefaultFont) & ", " & _
                                        SQLText(USR.DefaultSize) & ")"

    Try
      ret = dbSystem.Exec(loc_noexec_sql_command)
    Catch ex As app_exception
      Me.PushError(ex)
      USR = Nothing
      tmpDataTable = Nothing
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'End database transaction
    Try
      ' USR.UID receives new_UID only after this commit returns.
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'Success
    USR.UID = new_UID
    Return SUCCESS

  End Function

  ''' <summary>
  ''' Returns the details of a user.
  ''' </summary>
  ''' <param name="USR">User object containing requested user details.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetUser(ByVal UID As UInteger, ByRef USR As user) As UInteger
    Dim DTBL As DataTable
    Dim ret As UInteger
    Dim tmpUser As user

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Perform the SQL query to find the selected user
    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT UID, UGID, Name, Password, LastFID, RefreshRate, RowsPerPage, URLSense, DefaultFont, DefaultSize " & _
                          "FROM [User] WHERE UID=" & UID, DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      USR = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(54, "Requested user not found.", app_exception.errSeverity.Critical))
      DTBL = Nothing
      Return ERROR_OCCURRED
    End If

    'Create the user object
    tmpUser = New user
    ' NULL columns come back as Nothing and land in the user's properties as their type defaults.
    tmpUser.UID = SafeCast(DTBL.Rows(0)(0), DTBL.Rows(0).IsNull(0), "uint32")
    tmpUser.UGID = SafeCast(DTBL.Rows(0)(1), DTBL.Rows(0).IsNull(1), "uint32")
    tmpUser.Name = SafeCast(DTBL.Rows(0)(2), DTBL.Rows(0).IsNull(2), "string")
    tmpUser.Password = SafeCast(DTBL.Rows(0)(3), DTBL.Rows(0).IsNull(3), "string")
    tmpUser.LastFID = SafeCast(DTBL.Rows(0)(4), DTBL.Rows(0).IsNull(4), "string")
    tmpUser.RefreshRate = SafeCast(DTBL.Rows(0)(5), DTBL.Rows(0).IsNull(5), "uint32")
    tmpUser.RowsPerPage = SafeCast(DTBL.Rows(0)(6), DTBL.Rows(0).IsNull(6), "uint32")
    tmpUser.URLSense = SafeCast(DTBL.Rows(0)(7), DTBL.Rows(0).IsNull(7), "boolean")
    tmpUser.DefaultFont = SafeCast(DTBL.Rows(0)(8), DTBL.Rows(0).IsNull(8), "string")
    tmpUser.DefaultSize = SafeCast(DTBL.Rows(0)(9), DTBL.Rows(0).IsNull(9), "string")

    USR = tmpUser
    DTBL = Nothing
    Return SUCCESS

  End Function

  ''' <summary>
  ''' Updates a user.
  ''' </summary>
  ''' <param name="USR">User object representing the user to update.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function UpdateUser(ByVal UID As UInteger, ByRef USR As user) As UInteger
    Dim tmpDataTable As DataTable
    Dim ret As UInteger
    Dim loc_noexec_sql_command As String

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Ensure the user object is valid
    If USR Is Nothing Then
      Me.PushError(New app_exception(55, "Cannot update user.  Invalid user error.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    'Verify the user exists
    tmpDataTable = New DataTable
    Try
      ret = dbSystem.Exec("SELECT UID FROM [User] WHERE UID=" & UID, tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      USR = Nothing
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 Then
      Me.PushError(New app_exception(56, "Cannot update user.  User ID does not exist.", app_exception.errSeverity.Critical))
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    Else
      tmpDataTable = Nothing
    End If

    'Begin database transaction
    Try
      ret = dbSystem.BeginTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Return ERROR_OCCURRED
    End Try

    'Update the user
    loc_noexec_sql_command = "UPDATE [User] SET UGID=" & USR.UGID & _
                             ", Name=" & SQLText(USR.Name) & _
                             ", Password=" & SQLText(USR.Password) & _
                             ", LastFID=" & SQLText(USR.LastFID) & _
                             ", RefreshRate=" & USR.RefreshRate & _
                             ", RowsPerPage=" & USR.RowsPerPage & _
                             ", URLSense=" & SQLBool(USR.URLSense) & _
                             ", DefaultFont=" & SQLText(USR.DefaultFont) & _
                             ", DefaultSize=" & SQLText(USR.DefaultSize) & _
                             " WHERE UID=" & UID
    ' A Nothing Name or Password is stored as an empty string by SQLText.
    Try
      ret = dbSystem.Exec(loc_noexec_sql_command)
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    'End database transaction
    Try
      ret = dbSystem.CommitTrans
    Catch ex As app_exception
      Me.PushError(ex)
      Try
        ret = dbSystem.RollbackTrans()
      Catch ex2 As app_exception
        Me.PushError(ex2)
        Try
          dbSystem.Reset()
        Catch ex3 As app_exception
          Me.PushError(ex3)
          Return ERROR_OCCURRED
        End Try
        Return ERROR_OCCURRED
      End Try
      Return ERROR_OCCURRED
    End Try

    Return SUCCESS
  End Function

  ''' <summary>
  ''' Returns a list of user ID's.
  ''' </summary>
  ''' <param name="UID"> Array of UID values.</param>
  ''' <returns>Returns zero for successful completion.</returns>
  Public Function GetUserList(ByRef UID() As UInteger) As UInteger
    Dim DTBL As DataTable
    Dim X As UInteger
    Dim ret As UInteger
    Dim UIDList() As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    DTBL = New DataTable
    Try
      ret = dbSystem.Exec("SELECT UID FROM [User]", DTBL)
    Catch ex As app_exception
      Me.PushError(ex)
      UID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    End Try
    If DTBL.Rows.Count = 0 Then
      Me.PushError(New app_exception(50, "No users found.", app_exception.errSeverity.Warning))
      UID = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      ReDim UIDList(DTBL.Rows.Count - 1)
      X = 0
      For X = 0 To DTBL.Rows.Count - 1
        UIDList(X) = DTBL.Rows(X).Item(0)
      Next
      UID = UIDList
      DTBL = Nothing
      Return SUCCESS
    End If

  End Function

  ''' <summary>
  ''' Returns UID and Name of every user as a table. No users gives warning 50 and DTBL Nothing,
  ''' while a query failure leaves DTBL unchanged.
  ''' </summary>
  Public Function GetUsers(ByRef DTBL As DataTable) As UInteger
    Dim tmpDataTable As DataTable
    Dim ret As UInteger
    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return ERROR_OCCURRED
    End If

    tmpDataTable = New DataTable
    Try
      ret = dbSystem.Exec("SELECT UID, Name FROM [User]", tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      tmpDataTable = Nothing
      Return ERROR_OCCURRED
    End Try
    If tmpDataTable.Rows.Count = 0 Then
      Me.PushError(New app_exception(50, "No users found.", app_exception.errSeverity.Warning))
      tmpDataTable = Nothing
      DTBL = Nothing
      Return ERROR_OCCURRED
    Else
      DTBL = tmpDataTable
      Return SUCCESS
    End If

  End Function

  ''' <summary>
  ''' Authenticates a user.  The caller must supply a username and password, and should 
  ''' include a reference to a uinteger to receive the User ID assuming a successful authentication.
  ''' </summary>
  ''' <param name="strUsername">Username to be authenticated.</param>
  ''' <param name="strPasswordHash">Password hash to authenticate the user by.</param>
  ''' <param name="UID">Long integer that will receive the User ID value assuming a successful authentication.</param>
  ''' <returns> True indicates authentication successful.  False indicates authentication failed.</returns>
  Public Function AuthUser(ByVal strUsername As String, ByVal strPasswordHash As String, ByRef UID As UInteger) As Boolean
    Dim tmpDataTable As DataTable
    Dim ret As UInteger

    If bInitialized = False Then
      Me.PushError(New app_exception(1, "Application core not yet initialized.", app_exception.errSeverity.Critical))
      Return False
    End If

    'Lookup the user name in the data store
    tmpDataTable = New DataTable
    Try
      ' The name goes through SQLText, so an apostrophe in it is doubled rather than ending the
      ' literal.
      ret = dbSystem.Exec("SELECT UID, Name,Password FROM [User] WHERE Name=" & SQLText(strUsername), tmpDataTable)
    Catch ex As app_exception
      Me.PushError(ex)
      tmpDataTable = Nothing
      Return False
    End Try
    If tmpDataTable.Rows.Count <> 1 Then
      Me.PushError(New app_exception(51, "Authentication Failed.  Unknown user name.", app_exception.errSeverity.Warning))
      tmpDataTable = Nothing
      Return False
    End If

    'Authenticate the password
    If strPasswordHash = SafeCast(tmpDataTable.Rows(0)(2), tmpDataTable.Rows(0).IsNull(2), "string") Then
      'password matches
      UID = SafeCast(tmpDataTable.Rows(0)(0), tmpDataTable.Rows(0).IsNull(0), "uint32")
      tmpDataTable = Nothing
      SWEventLogging.WriteEntryAndLogToFile("Login for user '" & strUsername & "' successful.", System.Diagnostics.EventLogEntryType.Information)
      Return True
    Else
      'password does not match
      Me.PushError(New app_exception(52, "Authentication Failed.  Incorrect password.", app_exception.errSeverity.Warning))
      tmpDataTable = Nothing
      Return False
    End If

  End Function

#End Region

#Region "Data Type Conversion"

  ''' <summary>
  ''' Converts a data row value to the requested type.  Returns Nothing for null values.
  ''' </summary>
  Private Function SafeCast(ByVal item As Object, ByVal item_null As Boolean, ByRef to_type As String) As Object

    Select Case item_null
      Case True
        Return Nothing
      Case Else
        Select Case to_type
          Case "string"
            Try
              ' CType accepts convertible values such as numbers. If it throws, DirectCast is
              ' tried, and that succeeds only when the value already is a String.
              Return CType(item, String)
            Catch ex As Exception
              'Try another method
              Try
                Return DirectCast(item, String)
              Catch ex2 As InvalidCastException
                Return Nothing
              End Try
            End Try
          ' "uint32" converts with CType to Integer, so the boxed result is an Integer that
          ' callers convert again when assigning it to UInteger fields.
          Case "uint32"
            Try
              Return CType(item, Integer)
            Catch ex As Exception
              'Try another method
              Try
                Return DirectCast(item, Integer)
              Catch ex2 As InvalidCastException
                Return Nothing
              End Try
            End Try
          Case "boolean"
            Try
              ' CType to Boolean accepts numeric values (non-zero is True) as well as the texts
              ' True and False.
              Return CType(item, Boolean)
            Catch ex As Exception
              'Try another method
              Try
                Return DirectCast(item, Boolean)
              Catch ex2 As InvalidCastException
                Return Nothing
              End Try
            End Try
          Case "date"
            Try
              ' DirectCast needs the value to be a boxed Date already. Text is not parsed; it ends
              ' in the Catch and returns Nothing.
              Static tmpDate As Date
              tmpDate = DirectCast(item, Date)
              Return tmpDate.ToString("yyyy-MM-dd")
            Catch ex As Exception
              Return Nothing
            End Try
          Case "time"
            Try
              Static tmpTime As Date
              tmpTime = DirectCast(item, Date)
              Return tmpTime.ToString("HH:mm:ss")
            Catch ex As Exception
              Return Nothing
            End Try
          Case Else
            Return item
        End Select
    End Select

  End Function

#End Region

#Region " SQL String Building "

  ''' <summary>
  ''' Formats a filter value as an SQL literal for a field of type t. A dbInteger value that is a
  ''' single integer or a comma-separated integer list (with optional minus signs and spaces) is
  ''' returned unchanged. Everything else, including Nothing and every other field type, is quoted
  ''' by SQLText. Examples: "42" gives 42, "-1, 7" gives -1, 7, "4x" gives '4x', and Nothing gives
  ''' ''.
  ''' </summary>
  Private Function SQLiteDT(ByVal s As String, ByVal t As event_field.enumFieldType) As String
    'Returns an apostrophe delimited string unless the value is a plain dbInteger value or list.
    Select Case t
      Case event_field.enumFieldType.dbInteger
        ' The pattern is anchored at both ends, so text with anything besides digits, signs,
        ' commas and spaces, such as "5; x", falls through to quoting.
        If s IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(s, "^\s*-?\d+(\s*,\s*-?\d+)*\s*$") Then
          Return s
        End If
        Return Me.SQLText(s)
      Case Else
        Return Me.SQLText(s)
    End Select
  End Function

  ''' <summary>
  ''' Builds a contains-pattern for LIKE with backslash as the escape character. Backslashes are
  ''' doubled first, so the escapes added next for % and _ are not themselves doubled; then the
  ''' result is wrapped in %. Example: "50%_off" becomes "%50\%\_off%". The caller still quotes it
  ''' through SQLiteDT and adds ESCAPE '\'.
  ''' </summary>
  Private Function SQLiteEscLike(ByVal s As String) As String
    Dim x As String
    x = s.Replace("\", "\\")
    x = x.Replace("%", "\%")
    x = x.Replace("_", "\_")
    Return "%" & x & "%"
  End Function

  ''' <summary>
  ''' Quotes text as an SQL string literal by doubling each apostrophe: it's becomes 'it''s'.
  ''' Nothing becomes '', so values that were Nothing are written as empty strings and read back as
  ''' "" rather than Nothing.
  ''' </summary>
  Private Function SQLText(ByVal sText As String) As String
    If sText Is Nothing Then
      Return "''"
    End If
    Dim strSQL As String
    strSQL = "'" & sText.Replace("'", "''") & "'"
    Return strSQL
  End Function

  ''' <summary>
  ''' Writes booleans as the quoted literals 'true' and 'false'. Every boolean column written in
  ''' this class goes through it.
  ''' </summary>
  Private Function SQLBool(ByVal b As Boolean) As String
    Select Case b
      Case True
        Return "'true'"
      Case Else
        Return "'false'"
    End Select
  End Function

#End Region

End Class
