Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class LoggerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own temp folder, which
    ''' Dispose deletes.
    ''' </summary>
    Private mstrFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
    ''' <summary>
    ''' The expected path is LogPath, then Logs, then the abbreviated weekday of the current
    ''' culture, then LogName.
    ''' </summary>
    Private mstrLog As String = Path.Combine(mstrFolder, "Logs", Format(Date.Today, "ddd"), "Test.log")

    Private Function NewWriter(ByVal intLevel As TraceLevel) As Logger.LogWriter
        NewWriter = New Logger.LogWriter
        With NewWriter
            .LogPath = mstrFolder
            .LogName = "Test.log"
            .TraceLevel = intLevel
        End With
    End Function

    Private Function LogLines() As String()
        ' A level that writes nothing may leave no file, which counts as zero lines.
        If Not File.Exists(mstrLog) Then Return New String() {}
        Return File.ReadAllLines(mstrLog)
    End Function

    <Theory>
    <InlineData(TraceLevel.Off, "")>
    <InlineData(TraceLevel.Error, "E")>
    <InlineData(TraceLevel.Warning, "EW")>
    <InlineData(TraceLevel.Info, "EWI")>
    <InlineData(TraceLevel.Verbose, "EWIV")>
    Public Sub EachLevelWritesAtItsTraceLevel(ByVal intLevel As TraceLevel, ByVal strWritten As String)
        ' Each call logs under a one-letter procedure name, so the concatenated letters show which
        ' levels got through; Warning, for example, gives EW.
        With NewWriter(intLevel)
            .Error("E", "error")
            .Warning("W", "warning")
            .Info("I", "information")
            .Verbose("V", "verbose")
        End With
        ' <time>:<proc> (<msg>)
        Dim arrEntries() As Match = LogLines().Select(Function(l) Regex.Match(l, "^(.+):(\w) \(\w+\)$")).ToArray
        Assert.Equal(strWritten, String.Concat(arrEntries.Select(Function(m) m.Groups(2).Value)))
        Assert.All(arrEntries, Sub(m) Assert.True(Date.TryParse(m.Groups(1).Value, Nothing)))
    End Sub

    <Fact>
    Public Sub MissingLevelSettingsGiveTheDefaultLevels()
        ' The tests' configuration names no TraceLevel and no EventLevel
        Dim objLog As New Logger.LogWriter With {.LogPath = mstrFolder, .LogName = "Test.log"}
        objLog.Info("I", "information")
        objLog.Verbose("V", "verbose")
        Assert.Single(LogLines())
        Assert.Equal(EventLogEntryType.Warning, objLog.EventLogLevel)
    End Sub

    <Fact>
    Public Sub InitWritesSeparator()
        NewWriter(TraceLevel.Info).Init()
        Assert.Equal({"", New String("="c, 15)}, LogLines())
    End Sub

    <Fact>
    Public Sub EventLogGetsLevelsAtEventLevel()
        ' MONO_EVENTLOG_TYPE must be set to local: followed by a folder, where Mono stores each
        ' entry as a file; the test reads all of them.
        Dim strEventDir As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Replace("local:", "")
        ' The unique tag picks out this run's entries from any written to the same folder earlier.
        Dim strTag As String = Guid.NewGuid.ToString("N")
        ' TraceLevel Off keeps the log file out of it, so only the event log is checked.
        With NewWriter(TraceLevel.Off)
            .EvtLog = New EventLog("Application", ".", "LoggerTests")
            .EventLogLevel = EventLogEntryType.Warning
            .Error("E", "error " & strTag)
            .Warning("W", "warning " & strTag)
            .Info("I", "information " & strTag)
        End With
        Dim strEntries As String = String.Concat(Directory.GetFiles(strEventDir, "*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
        Assert.Contains("error " & strTag, strEntries)
        Assert.Contains("warning " & strTag, strEntries)
        Assert.DoesNotContain("information " & strTag, strEntries)
    End Sub

    <Fact>
    Public Sub OversizeLogLosesOldestLinesAndOldLogIsRemoved()
        Directory.CreateDirectory(Path.GetDirectoryName(mstrLog))
        ' 40000 lines of 40 digits make about 1.64 to 1.68 million bytes, depending on the line
        ' ending, which is above the 2^20 bound the test allows after the next write.
        File.WriteAllLines(mstrLog, Enumerable.Range(0, 40000).Select(Function(i) i.ToString("D40")))
        With NewWriter(TraceLevel.Info)
            .LogMax = 1
            .Info("I", "after")
        End With
        Dim arrLines() As String = LogLines()
        ' Staying within this range after one more entry shows the writer trimmed the file.
        Assert.InRange(New FileInfo(mstrLog).Length, 1000000, 2 ^ 20)
        Assert.NotEqual(0.ToString("D40"), arrLines(0))
        ' The second-to-last line is the last old line, so trimming kept the end of the file,
        ' dropped the oldest lines and appended after them.
        Assert.Equal(39999.ToString("D40"), arrLines(arrLines.Length - 2))
        Assert.EndsWith(":I (after)", arrLines.Last)

        ' Seven days back lands in the same weekday folder, so the file is found but is last
        ' week's; the next write starts it anew, leaving a single line.
        File.SetLastWriteTime(mstrLog, Date.Now.AddDays(-7))
        NewWriter(TraceLevel.Info).Info("I", "next day")
        Assert.Single(LogLines())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mstrFolder) Then Directory.Delete(mstrFolder, True)
    End Sub
End Class
