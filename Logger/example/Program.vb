' Example: a LogWriter configured by App.config, writing at each level
Module Program
    ''' <summary>
    ''' The example uses no log path or level settings of its own, so the LogWriter's behaviour here
    ''' comes from its defaults and App.config.
    ''' </summary>
    Sub Main()
        Dim Log As New Logger.LogWriter
        Log.EvtLog = New EventLog("Application", ".", "LoggerExample")
        ' Init writes a blank line and a line of fifteen '=' signs to the log file, which marks
        ' where this run starts.
        Log.Init()
        Log.Error("Main", "an error: to the log file and the Event Log")
        Log.Warning("Main", "a warning: to the log file and the Event Log")
        Log.Info("Main", "information: to the log file only, as EventLevel is warning")
        Log.Verbose("Main", "verbose details: to the log file only")
    End Sub
End Module
