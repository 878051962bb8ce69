Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports pelnevio.Common.Logging

Public Class LogServiceTests

    ''' <summary>
    ''' Loads the program's NLog.config from the output folder and renders the "logfile" target's
    ''' file name with the current time, so the test reads the file the line is written to.
    ''' </summary>
    Private Shared Function UseProgramConfig() As String
        LogManager.Configuration = New XmlLoggingConfiguration(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NLog.config"))
        Dim target = CType(LogManager.Configuration.FindTargetByName("logfile"), FileTarget)
        Return target.FileName.Render(New LogEventInfo With {.TimeStamp = DateTime.Now})
    End Function

    <Fact>
    Public Sub LogLineGoesToConfiguredFileWithPrefix()
        Dim file = UseProgramConfig()
        ' The second argument supplies the prefix; the line must end with level, logger, prefix
        ' and message, separated by "|".
        Dim log As New LogService(LogManager.GetLogger("LogTest"), Function() "session42")
        Dim marker = Guid.NewGuid().ToString()

        log.Info("hello {0}", Function() New Object() {marker})
        log.Flush()

        Dim line = IO.File.ReadAllLines(file).Single(Function(l) l.Contains(marker))
        Assert.EndsWith("|INFO|LogTest|session42|hello " & marker, line)
    End Sub

    <Fact>
    Public Sub OneArgumentLoggerWritesWithoutPrefixAndSurvivesBadFormat()
        Dim file = UseProgramConfig()
        Dim log As New LogService(LogManager.GetLogger("LogTest"))
        Dim marker = Guid.NewGuid().ToString()

        ' Two placeholders get one argument: formatting fails, yet the line is still written with
        ' the raw format text and no exception escapes.
        log.Warn(marker & " {0} {1}", Function() New Object() {"only one"})
        log.Flush()

        Dim lines = IO.File.ReadAllLines(file).Where(Function(l) l.Contains(marker)).ToList()
        Assert.Contains(lines, Function(l) l.EndsWith("|WARN|LogTest|" & marker & " {0} {1}"))
    End Sub

    <Fact>
    Public Sub BumpedLevelsAreWrittenAtTheirTarget()
        Dim file = UseProgramConfig()
        Dim log As New LogService(LogManager.GetLogger("LogTest"))
        Dim marker = Guid.NewGuid().ToString()
        ' BumpTo is Shared, so the Finally clears it and the bump cannot leak into other tests;
        ' the Trace call made meanwhile must appear as WARN.
        LogService.BumpTo(LogLevel.Trace, LogLevel.Warn)
        Try
            log.Trace(marker)
        Finally
            LogService.ClearBumps()
        End Try
        log.Flush()

        Assert.Contains(IO.File.ReadAllLines(file), Function(l) l.EndsWith("|WARN|LogTest|" & marker))
    End Sub
End Class
