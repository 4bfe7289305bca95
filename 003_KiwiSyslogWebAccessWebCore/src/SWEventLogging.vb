Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
'''  log events from a single source (machine)
'''  writes event to computers 'Event Log'
'''  intended to be private and internal to this dll
'''</summary>
Friend NotInheritable Class SWEventLogging
#Region "Member Variables"
    ''' <summary>
    ''' Sources this class registers are created under this event log name.
    ''' </summary>
    Private Const SW_EVENT_LOG_NAME As String = "ValteMex.Net"
    Private Const SW_DEFAULT_SOURCE As String = "SWService"
    Private Const SW_DEFAULT_ERROR_LOG_FILE_NAME As String = "ErrorLog.log"
    Private Const SW_DEFAULT_DEBUG_LOG_FILE_NAME As String = "DebugLog.log"
    Private Shared mReady As Boolean
    Private Shared mSWEventLog As EventLog
    Private Shared mEventSource As String = SW_DEFAULT_SOURCE
    Private Shared mLastError As String
    Private Shared mErrorLogFileName As String = SW_DEFAULT_ERROR_LOG_FILE_NAME
    Private Shared mDebugLogFileName As String = SW_DEFAULT_DEBUG_LOG_FILE_NAME
    Private Shared mDebugWriterThread As Thread
    ''' <summary>
    ''' Shared between callers and the writer thread; every access to the queue's contents locks
    ''' on the queue object itself.
    ''' </summary>
    Private Shared mOutputDebugQueue As New Queue(Of String)
    Private Shared mWriteSignal As New AutoResetEvent(False)
    ''' <summary>
    ''' When set, this folder replaces the assembly's folder as the base for unqualified log
    ''' file names.
    ''' </summary>
    Private Shared mErrorLogPath As String = Nothing
#End Region
#Region "Private Methods"
    Private Sub New()
    End Sub
    Private Shared Function AppDotPath() As String
        If mErrorLogPath IsNot Nothing Then Return mErrorLogPath
        Return Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
#End Region
#Region "Friend Methods"
    Friend Shared Property ErrorLogFileName() As String
        Get
            Return mErrorLogFileName
        End Get
        Set(ByVal Value As String)
            ' Nothing or empty leaves the current name. A name with a backslash is used as
            ' given; otherwise it goes under the base folder, e.g. "Kiwi" with base "C:\App"
            ' becomes "C:\App\Kiwi.log". Any dot in the full path, even in a folder name,
            ' counts as an extension.
            If Value IsNot Nothing AndAlso Value.Length > 0 Then
                ' determine whether new name is qualified or not
                If Value.Contains("\") Then
                    mErrorLogFileName = Value
                Else
                    mErrorLogFileName = AppDotPath() & "\" & Value
                End If
                ' check for file extension
                If Not (mErrorLogFileName.Contains(".")) Then mErrorLogFileName &= ".log"
            End If
        End Set
    End Property
    Friend Shared Property DebugLogFileName() As String
        Get
            Return mDebugLogFileName
        End Get
        Set(ByVal Value As String)
            ' Same rules as ErrorLogFileName.
            If Value IsNot Nothing AndAlso Value.Length > 0 Then
                ' determine whether new name is qualified or not
                If Value.Contains("\") Then
                    mDebugLogFileName = Value
                Else
                    mDebugLogFileName = AppDotPath() & "\" & Value
                End If
                ' check for file extension
                If Not (mDebugLogFileName.Contains(".")) Then mDebugLogFileName &= ".log"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only queues the message; the file is written on the writer thread. Errors are swallowed
    ''' so debug logging never throws into the caller.
    ''' </summary>
    Friend Shared Sub WriteToDebugLog(ByVal EventMessage As String)
        ' Write to the DebugLog but store and write the stream to disk easier to analyze the stack 
        Try
            SyncLock mOutputDebugQueue
                mOutputDebugQueue.Enqueue(EventMessage)
                ' The writer ends after 10 seconds without a signal, so a message arriving
                ' later starts a new thread.
                If mDebugWriterThread Is Nothing OrElse (Not (mDebugWriterThread.IsAlive)) Then
                    mDebugWriterThread = New Thread(AddressOf SWEventLogging.WriteQueueToDebugFileLog)
                    mDebugWriterThread.Name = "DebugWriter"
                    mDebugWriterThread.IsBackground = True ' don't keep application open for this thread
                    mDebugWriterThread.Start()
                Else
                    mWriteSignal.Set()
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Each pass reopens the file in append mode, drains the queue, then waits up to 10 seconds
    ''' for more. Any exception ends the thread after a warning (ID 3007); messages still queued
    ''' are written by the next writer thread.
    ''' </summary>
    Private Shared Sub WriteQueueToDebugFileLog()
        Dim DebugWriter As StreamWriter
        Dim blnWait As Boolean
        Try
            Do
                If mDebugLogFileName IsNot Nothing AndAlso mDebugLogFileName.Length > 0 Then
                    DebugWriter = New StreamWriter(mDebugLogFileName, True)
                    Try
                        While mOutputDebugQueue.Count > 0
                            Dim strLine As String
                            SyncLock mOutputDebugQueue
                                strLine = mOutputDebugQueue.Dequeue
                            End SyncLock
                            DebugWriter.WriteLine(strLine)
                        End While
                        DebugWriter.Flush()
                        DebugWriter.Close()
                    Finally
                        If (Not (DebugWriter Is Nothing)) Then DebugWriter.Dispose()
                    End Try
                End If
                ' WaitOne returns False on timeout, which ends the loop and the thread unless a
                ' message came in meanwhile; a caller after that starts a new thread.
                blnWait = mWriteSignal.WaitOne(10000, True)
                SyncLock mOutputDebugQueue
                    If Not blnWait Then blnWait = mOutputDebugQueue.Count > 0
                    If Not blnWait Then mDebugWriterThread = Nothing
                End SyncLock
            Loop While blnWait
        Catch ex As Exception
            WriteEntry("There was an Error writing to debug log file " & mDebugLogFileName & vbCrLf & "Error Detail -" & ex.Message, EventLogEntryType.Warning, 3007)
        End Try
    End Sub
    Friend Shared Property EventSource() As String
        Get
            ' event source to use with this log
            Return mEventSource
        End Get
        Set(ByVal Value As String)
            ' every event must originate from a source
            If Value.Length > 0 Then
                ' Setting the same name again does not reopen the log.
                If (mEventSource Is Nothing OrElse (Not mEventSource.Equals(Value))) Then
                    'If there is a change to source name, then Open this log again with the new source value
                    mEventSource = Value    ' set new value
                    OpenEventLog()          ' create a new log with this source
                End If
            End If
            Return
        End Set
    End Property
    Friend Shared Function WriteEntryAndLogToFile(ByVal EventMessage As String) As Boolean
        ' And evaluates both sides, so the file is written even when the event log write
        ' fails.
        Return WriteEntry(EventMessage) And WriteEventToFileLog(EventMessage)
    End Function
    Friend Shared Function WriteEntryAndLogToFile(ByVal EventMessage As String, ByVal LogEntryType As EventLogEntryType) As Boolean
        Return WriteEntry(EventMessage, LogEntryType) And WriteEventToFileLog(EventMessage)
    End Function
    ''' <summary>
    ''' Returns False, the Function default, when the log cannot be opened or the write throws.
    ''' Trace output is written before the event log entry.
    ''' </summary>
    Friend Shared Function WriteEntry(ByVal EventMessage As String) As Boolean
        ' attempt to write event to Windows event log
        If EventLogReady() Then
            Try
                Trace.WriteLine(DateTime.Now.ToString(CultureInfo.InvariantCulture) & " " & EventMessage)
                mSWEventLog.WriteEntry(EventMessage, EventLogEntryType.Information)
                Return True

            Catch
            End Try
        End If

    End Function
    Friend Shared Function WriteEntry(ByVal EventMessage As String, ByVal LogEntryType As EventLogEntryType) As Boolean
        ' attempt to write event to Windows event log
        If EventLogReady() Then
            Try
                Trace.WriteLine(DateTime.Now.ToString(CultureInfo.InvariantCulture) & " " & EventMessage)
                mSWEventLog.WriteEntry(EventMessage, LogEntryType)
                Return True

            Catch
            End Try
        End If
    End Function
    Friend Shared Function WriteEntry(ByVal EventMessage As String, ByVal LogEntryType As EventLogEntryType, ByVal EventID As Int32) As Boolean
        ' attempt to write event to Windows event log
        If EventLogReady() Then
            Try
                Trace.WriteLine(DateTime.Now.ToString(CultureInfo.InvariantCulture) & " " & EventMessage)
                mSWEventLog.WriteEntry(EventMessage, LogEntryType, EventID)
                Return True

            Catch
            End Try
        End If
    End Function
    Friend Shared Function WriteEntry(ByVal EventMessage As String, ByVal LogEntryType As EventLogEntryType, ByVal EventID As Int32, ByVal Category As Int16) As Boolean
        ' attempt to write event to Windows event log
        If EventLogReady() Then
            Try
                Trace.WriteLine(DateTime.Now.ToString(CultureInfo.InvariantCulture) & " " & EventMessage)
                mSWEventLog.WriteEntry(EventMessage, LogEntryType, EventID, Category)
                Return True

            Catch
            End Try
        End If
    End Function
    Friend Shared Function WriteEntry(ByVal EventMessage As String, ByVal LogEntryType As EventLogEntryType, ByVal EventID As Int32, ByVal Category As Int16, ByVal RawData() As Byte) As Boolean
        ' attempt to write event to Windows event log
        If EventLogReady() Then
            Try
                Trace.WriteLine(DateTime.Now.ToString(CultureInfo.InvariantCulture) & " " & EventMessage)
                mSWEventLog.WriteEntry(EventMessage, LogEntryType, EventID, Category, RawData)
                Return True

            Catch
            End Try
        End If
    End Function
    ''' <summary>
    ''' Opens lazily; while opening fails, every write tries again.
    ''' </summary>
    Private Shared Function EventLogReady() As Boolean
        ' check whether class has been successfully initialized (has a source to log to)
        ' if not yet initialized then attempt to initialize 
        ' ie Open or create an Event Source
        If mSWEventLog IsNot Nothing Then
            Return True
        Else
            Return OpenEventLog()
        End If
    End Function
    ''' <summary>
    ''' Each line is the time in the current culture, " - ", the message, then CR LF. Text is
    ''' ASCII encoded, so characters outside ASCII are written as "?". FileShare.ReadWrite lets
    ''' other readers and writers keep the file open.
    ''' </summary>
    Friend Shared Function WriteEventToFileLog(ByVal EventMessage As String) As Boolean
        Dim strLine As String
        If mErrorLogFileName IsNot Nothing AndAlso mErrorLogFileName.Length > 0 Then
            strLine = DateTime.Now.ToString(CultureInfo.CurrentCulture) + " - "
            Dim fs As FileStream = Nothing
            Try
                fs = New FileStream(mErrorLogFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                If fs.CanWrite Then
                    With fs
                        .Write(System.Text.Encoding.ASCII.GetBytes(strLine), 0, System.Text.Encoding.ASCII.GetByteCount(strLine))
                        .Write(System.Text.Encoding.ASCII.GetBytes(EventMessage), 0, System.Text.Encoding.ASCII.GetByteCount(EventMessage))
                        .WriteByte(13) ' CR
                        .WriteByte(10) ' LF
                    End With
                End If
                Trace.WriteLine(DateTime.Now.ToString(CultureInfo.InvariantCulture) & " " & EventMessage)
                Return fs.CanWrite
            Catch ex As Exception
                ' Try and mention that we have an error to the Event Log
                WriteEntry("There was an Error writing to log file " & mErrorLogFileName & vbCrLf & "Error Detail -" & ex.Message, EventLogEntryType.Warning, 3007)
            Finally
                ' Errors on close are ignored so they cannot replace the original outcome.
                If (Not (fs Is Nothing)) Then Try : fs.Close() : Catch : End Try
            End Try
        End If
    End Function
    Friend Shared Function WriteEventToDebugListeners(ByVal EventMessage As String) As Boolean
        Trace.WriteLine(EventMessage)
    End Function
    ''' <summary>
    ''' Creating a source usually needs administrative rights; on failure the exception text
    ''' goes to mLastError and the result is False. A source already registered under another
    ''' log keeps writing to that log.
    ''' </summary>
    Private Shared Function OpenEventLog() As Boolean
        ' open the Event Log that will be used for writing events
        If mEventSource IsNot Nothing AndAlso mEventSource.Length > 0 Then
            Try
                ' A source has been specified
                ' Check whether this source exists yet
                ' and create the Source if it doesn't already exist
                If Not (EventLog.SourceExists(mEventSource)) Then
                    EventLog.CreateEventSource(mEventSource, SW_EVENT_LOG_NAME)
                End If
                ' Open This Event Log
                mSWEventLog = New EventLog
                mSWEventLog.Source = mEventSource
                mReady = True
                Return True

            Catch ex As Exception
                mLastError = ex.ToString
            End Try
        End If
    End Function
    Friend ReadOnly Property LastError() As String
        Get
            LastError = mLastError
        End Get
    End Property
    Friend ReadOnly Property Ready() As Boolean
        Get
            Return mReady
        End Get
    End Property
    ''' <summary>
    ''' One name sets both the source and the error log, e.g. "Kiwi" gives source "Kiwi" and
    ''' file "&lt;base&gt;\Kiwi.log".
    ''' </summary>
    Friend Shared Sub SetEventSourceName(ByVal EventSourceName As String)
        EventSource = EventSourceName
        ErrorLogFileName = EventSourceName & ".log"
    End Sub
    ''' <summary>
    ''' The path must be stored before SetEventSourceName, because the file name is resolved
    ''' against it. All state is shared, so each instance changes it for every caller.
    ''' </summary>
    Friend Sub New(ByVal EventSourceName As String, ByVal ErrorLogPath As String)
        mErrorLogPath = ErrorLogPath
        SetEventSourceName(EventSourceName)
    End Sub
#End Region

End Class
