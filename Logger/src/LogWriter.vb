Imports System.IO
Imports System.Configuration
'********************************************************************
'   PROGRAM:            Logger
'   GROUP:              Framework
'   TECHNOLOGY:         VB.Net
'
'   LANGUAGE:           Visual Basic .Net
'
'   DESCRIPTION:        Application logger
'
'   NOTES:              Configured through app config file
'                       
'   ASSEMBLY USE:       
'       Static
'           Imports/uses:   System.Diagnostics.EventLogEntryType
'                           System.Diagnostics.TraceLevel
'                           System.Diagnostics.EventLog
'           
'       Dynamic
'           Access:         Dim Log As New Logger.LogWriter
'                           Log.Init()
'                           Log.Verbose("Array4", "Processing rec " & arrCustomers(2).CustomerId)
'********************************************************************

Public Class LogWriter
    ''' <summary>
    ''' Shared, so all instances in the process serialize their file access. Other processes are
    ''' not covered by this lock.
    ''' </summary>
    Private Shared ReadOnly mobjLock As New Object
    Dim mevtLog As EventLog
    Dim mstrLogPath As String
    Dim mstrLogName As String
    Dim mintLogMax As Integer
    Dim mintTraceLevel As TraceLevel
    Dim mintEventLogLevel As EventLogEntryType

    Public Property EvtLog() As EventLog
        Get
            EvtLog = mevtLog
        End Get
        Set(ByVal Value As EventLog)
            mevtLog = Value
        End Set
    End Property

    ' Address of log file
    Public Property LogPath() As String
        Get
            LogPath = mstrLogPath
        End Get
        Set(ByVal Value As String)
            mstrLogPath = Value
            ' If not specified, the current directory is used
            If Len(Value) = 0 Then
                mstrLogPath = My.Application.Info.DirectoryPath
            ElseIf Value.Equals("..\") Or Value.Equals("../") Then
                ' Only the exact strings "..\" and "../" select the parent of the application
                ' folder.
                mstrLogPath = New DirectoryInfo(My.Application.Info.DirectoryPath).Parent.FullName
            End If
            ' The trailing backslash lets the weekday folder name be appended directly.
            If Not mstrLogPath.EndsWith("\") Then mstrLogPath += "\"
            ' If the word Logs is not included in the path, the Logs directory is used
            If Not mstrLogPath.Contains("\Logs\") Then mstrLogPath += "Logs\"
        End Set
    End Property

    ' Name of log file
    Public Property LogName() As String
        Get
            LogName = mstrLogName
        End Get
        Set(ByVal Value As String)
            mstrLogName = Value
            ' Default log name to Trace log
            If Len(mstrLogName) = 0 Then mstrLogName = "Trace.log"
        End Set
    End Property

    ' Max size of log file (in MBs)
    Public Property LogMax() As Integer
        Get
            LogMax = mintLogMax
        End Get
        Set(ByVal Value As Integer)
            ' Stores bytes, not megabytes, and the getter returns bytes, so assigning LogMax
            ' back to itself multiplies again. Example: 5 gives 5,242,880. A value of 0 turns
            ' truncation off. Values from 2048 up do not fit in an Integer and throw
            ' OverflowException.
            mintLogMax = Value * 2 ^ 20
        End Set
    End Property

    ' Trace level for writing entries
    Public Property TraceLevel() As TraceLevel
        Get
            TraceLevel = mintTraceLevel
        End Get
        Set(ByVal Value As TraceLevel)
            mintTraceLevel = Value
        End Set
    End Property

    ' Trace level for writing entries to the Event Log
    Public Property EventLogLevel() As EventLogEntryType
        Get
            EventLogLevel = mintEventLogLevel
        End Get
        Set(ByVal Value As EventLogEntryType)
            mintEventLogLevel = Value
        End Set
    End Property

    ' <summary>
    '   Write the initial separator to the log file
    ' </summary>
    ' <remarks>
    '   Use to separate output from the last run
    ' </remarks>
    Sub Init()
        Dim strPath As String

        strPath = GetCurrentLogPath()
        If Len(strPath) > 0 Then
            ' Unlike LogToFile, this write takes no lock, and a failure to open the file
            ' reaches the caller.
            Dim sw As New StreamWriter(strPath, True)
            Try
                sw.WriteLine(vbCrLf & StrDup(15, "="c))
            Finally
                sw.Close()
            End Try
        End If
    End Sub

    ' <summary>
    '   Write the error to the log file and the Event Log
    ' </summary>
    ' <remarks>
    '   Use for all errors that should stop processing
    ' </remarks>
    Sub [Error](ByVal strProc As String, ByVal strMsg As String)
        Dim strLogMsg As String

        ' Errors reach the file at every level except Off.
        If TraceLevel > TraceLevel.Off Then
            strLogMsg = strProc & " (" & strMsg & ")"
            LogToFile(strLogMsg)
        End If

        ' The Event Log is filtered by EventLogLevel alone, whatever TraceLevel is. Only
        ' strMsg is sent there, without strProc.
        LogEvent(strMsg, EventLogEntryType.Error)
    End Sub

    ' <summary>
    '   Write the warning to the log file and the Event Log
    ' </summary>
    ' <remarks>
    '   Use for all errors that do not stop processing
    ' </remarks>
    Sub Warning(ByVal strProc As String, ByVal strMsg As String)
        Dim strLogMsg As String

        If TraceLevel >= TraceLevel.Warning Then
            strLogMsg = strProc & " (" & strMsg & ")"
            LogToFile(strLogMsg)
        End If

        LogEvent(strMsg, EventLogEntryType.Warning)
    End Sub

    ' <summary>
    '   Write the information to the log file and the Event Log
    ' </summary>
    ' <remarks>
    '   Use for recording major events (process events)
    ' </remarks>
    Sub Info(ByVal strProc As String, ByVal strMsg As String)
        Dim strLogMsg As String

        If TraceLevel >= TraceLevel.Info Then
            strLogMsg = strProc & " (" & strMsg & ")"
            LogToFile(strLogMsg)
        End If

        LogEvent(strMsg, EventLogEntryType.Information)
    End Sub

    ' <summary>
    '   Write the information to the log file only
    ' </summary>
    ' <remarks>
    '   Use to provide verbose details of the processing
    '   Not intended to be used when run in production
    ' </remarks>
    Sub Verbose(ByVal strProc As String, ByVal strMsg As String)
        Dim strLogMsg As String

        ' Write to log file
        If TraceLevel >= TraceLevel.Verbose Then
            strLogMsg = strProc & " (" & strMsg & ")"
            LogToFile(strLogMsg)
        End If
    End Sub

    ' <summary>
    '   Write event to Event Log
    ' </summary>
    Private Sub LogEvent(ByVal strMsg As String, ByVal Level As EventLogEntryType)
        Try
            ' EventLogEntryType values are Error 1, Warning 2, Information 4, so a level
            ' writes itself and everything more severe. Exceptions from WriteEntry are
            ' discarded, including when EvtLog was never assigned.
            If EventLogLevel >= Level Then
                mevtLog.WriteEntry(strMsg, Level)
            End If
        Catch
        End Try
    End Sub

    ' <summary>
    '   Write msg to log file
    ' </summary>
    Private Sub LogToFile(ByVal strMsg As String)
        Dim strPath As String

        strPath = GetCurrentLogPath()
        If Len(strPath) > 0 Then
            Try
                ' Lock access to log file 
                SyncLock mobjLock
                    Dim sw As StreamWriter
                    sw = New StreamWriter(strPath, True)
                    Try
                        ' The timestamp uses the current culture's format. Entries read as
                        ' "<time>:<proc> (<msg>)".
                        sw.WriteLine(DateTime.Now.ToString & ":" & strMsg)
                        sw.Flush()
                    Catch ex As Exception
                        ' Catch any errors and continue processing
                    Finally
                        sw.Close()
                    End Try
                End SyncLock
            Catch
            End Try
        End If
    End Sub

    ' <summary>
    ' Truncate file to below max size
    ' </summary>
    Private Sub TruncateFile(ByVal strPath As String)
        Dim strNewPath As String
        Dim sr As IO.StreamReader
        Dim sw As IO.StreamWriter
        Dim intLen As Long
        Dim sb As Text.StringBuilder

        If LogMax > 0 Then
            ' Bytes over the limit. Example: a 5,300,000 byte file with LogMax 5,242,880 gives
            ' 57,120 to remove.
            intLen = FileLen(strPath) - LogMax
            If intLen > 0 Then
                ' Get temporary file and open it for writing
                strNewPath = Path.GetTempFileName()
                sr = New StreamReader(strPath)
                sw = New StreamWriter(strNewPath)
                Try
                    ' Cut off start of file
                    sb = New Text.StringBuilder
                    ' Drops whole lines until the characters dropped reach intLen. Line breaks are
                    ' not counted, so the cut lands on a line boundary slightly past the limit.
                    While sb.Length < intLen
                        sb.Append(sr.ReadLine)
                    End While
                    ' Write rest of file to temp file
                    While sr.Peek <> -1
                        sw.WriteLine(sr.ReadLine)
                    End While
                    ' The reader must be closed before the delete, and the writer before the move,
                    ' or the open handles block those calls. The caller holds mobjLock for this
                    ' whole swap.
                    sr.Close()
                    ' Remove old log file
                    File.Delete(strPath)
                    ' Move new truncated log file
                    sw.Flush()
                    sw.Close()
                    File.Move(strNewPath, strPath)
                Finally
                    ' A failed swap still releases both files, and drops the temp file while the log is still there
                    sr.Close()
                    sw.Close()
                    If File.Exists(strPath) AndAlso File.Exists(strNewPath) Then File.Delete(strNewPath)
                End Try
            End If
        End If
    End Sub

    ' <summary>
    ' Get path to current log
    ' </summary>
    ' <remarks>
    ' - Truncates current log if above max size or removes it if it was written on another day
    ' - Does not create file
    ' - Creates the log directory if it does not exist
    '
    ' Dir structure <mstrLogPath>\<dayofweek>\<mstrLogName>
    '   EX:         C:\Program Files\CustomerService\Logs\Wed\CustomerService.log
    ' </remarks>
    Private Function GetCurrentLogPath() As String
        Dim strDir As String
        Dim dirLogPath As DirectoryInfo

        ' One subdir for each day of the week	ex: Mon, Tue
        strDir = mstrLogPath & Format(DateTime.Today, "ddd")
        ' The path is set before the Try, so it is still returned when creating the folder
        ' fails. LogToFile then catches the failed write.
        GetCurrentLogPath = strDir & "\" & mstrLogName
        Try
            ' Log path may have extra \
            Do While strDir.Contains("\\")
                strDir = strDir.Replace("\\", "\")
            Loop
            ' If the directory does not exist, create it
            dirLogPath = New DirectoryInfo(strDir)
            If Not dirLogPath.Exists Then dirLogPath.Create()
            ' If the log file exists
            If File.Exists(GetCurrentLogPath) Then
                ' Lock log folder so no conflicts can occur
                SyncLock mobjLock
                    ' If file is old, delete it
                    If File.GetLastWriteTime(GetCurrentLogPath).Date <> DateTime.Today Then
                        File.Delete(GetCurrentLogPath)
                    Else
                        ' Otherwise, truncate it if necessary
                        TruncateFile(GetCurrentLogPath)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ' Catch any errors and continue processing
        End Try
    End Function


    Public Sub New()
        Dim nvcConfig As Specialized.NameValueCollection

        ' A missing or unreadable setting is skipped and the rest still load. Missing LogPath
        ' and LogName fall back in their setters, a missing LogMax becomes 0, and missing levels
        ' take the Case Else defaults.
        On Error Resume Next
        nvcConfig = ConfigurationManager.AppSettings
        LogPath = nvcConfig("LogPath")
        LogName = nvcConfig("LogName")
        LogMax = CInt(nvcConfig("LogMax"))
        Select Case LCase(nvcConfig("TraceLevel"))
            Case "off", "none"
                TraceLevel = TraceLevel.Off           ' Log nothing, including fatal errors
            Case "error"
                TraceLevel = TraceLevel.Error         ' Log Error messages only
            Case "warning"
                TraceLevel = TraceLevel.Warning       ' Log error and warning messages
            Case "information"
                TraceLevel = TraceLevel.Info                ' Log error, warning, and information messages
            Case "verbose"
                TraceLevel = TraceLevel.Verbose       ' Log entry including debugging information
            Case Else
                TraceLevel = TraceLevel.Info          ' Log error, warning, and information messages
        End Select
        Select Case LCase(nvcConfig("EventLevel"))
            Case "off", "none"                                ' Write absolutely nothing to the event log (default for EventLogEntryType)
                ' 0 is below Error, so the check in LogEvent never passes.
                EventLogLevel = 0                             ' 0 is not an EventLogEntryType
            Case "error"
                EventLogLevel = EventLogEntryType.Error       ' Write error messages to event log
            Case "warning"
                EventLogLevel = EventLogEntryType.Warning     ' Write error and warning messages to event log
            ' The Event Log has no verbose type, so verbose maps to Information.
            Case "information", "info", "verbose"
                EventLogLevel = EventLogEntryType.Information  ' Write error, warning, and information messages to event log
            Case Else
                EventLogLevel = EventLogEntryType.Warning      ' Write error and warning messages to event log
        End Select

        nvcConfig = Nothing
    End Sub
End Class
