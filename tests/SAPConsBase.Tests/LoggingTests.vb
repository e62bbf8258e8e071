Imports System.IO
Imports SAPConsBase.Configuration
Imports SAPConsBase.Logging
Imports SAPConsBase.Logging.Core
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit calls Dispose after each test, which resets CLogManager's shared configuration. Together
''' with the disabled parallelization, this keeps one test's level, file or appender from reaching
''' another.
''' </summary>
Public Class LoggingTests
    Implements IDisposable

    ''' <summary>
    ''' Keeps each event in memory so a test can assert on exactly what reached the root appender.
    ''' Close has nothing to release.
    ''' </summary>
    Private Class ListAppender
        Implements IAppender
        Public ReadOnly Events As New List(Of CLoggingEvent)
        Public Sub DoAppend(ByVal aLoggingEvent As CLoggingEvent) Implements IAppender.DoAppend
            Events.Add(aLoggingEvent)
        End Sub
        Public Sub Close() Implements IAppender.Close
        End Sub
    End Class

    ''' <summary>
    ''' Each test instance gets a fresh loggerConfig section from an empty temporary config. Tests
    ''' set Level or LogFile on it before calling ConfigureInteractiveExcel.
    ''' </summary>
    Private ReadOnly m_Section As CLoggerConfigSection = CConfigSection(Of CLoggerConfigSection).GetSection(ConfigurationTests.OpenTempConfig("<configuration/>"), "loggerConfig")

    Public Sub Dispose() Implements IDisposable.Dispose
        CLogManager.ResetConfiguration()
    End Sub

    <Fact>
    Public Sub RootAppenderGetsTheEventsFromTheConfiguredLevelUp()
        m_Section.Level.Value = "warn"
        CLogManager.ConfigureInteractiveExcel(m_Section)
        Dim appender As New ListAppender
        CLogManager.AddRootAppender(appender)
        Dim log As ILog = CLogManager.GetLogger(GetType(LoggingTests))

        ' With the level at warn, the Info call is dropped and only the Warn event, with its
        ' exception, should reach the appender. Error lies above Warn, so IsErrorEnabled stays
        ' true.
        log.Info("dropped")
        log.Warn("kept", New InvalidOperationException("cause"))

        Assert.False(log.IsInfoEnabled)
        Assert.True(log.IsErrorEnabled)
        Dim e As CLoggingEvent = Assert.Single(appender.Events)
        Assert.Equal("kept", e.MessageObject)
        Assert.Equal(CLevel.Warn, e.Level)
        Assert.Equal("cause", e.ExceptionObject.Message)
        Assert.Equal(GetType(LoggingTests).FullName, e.LoggerName)
    End Sub

    <Fact>
    Public Sub ConfiguredLogFileReceivesTheEvents()
        Dim file As String = Path.GetTempFileName()
        m_Section.LogFile.Value = file
        CLogManager.ConfigureInteractiveExcel(m_Section)

        CLogManager.GetLogger("file test").Error("boom")
        ' No Level is set in this test. The Error line must be written as logger name, " - ",
        ' message, while the Perf event is expected to stay out of the file.
        CLogManager.GetLogger("file test").Perf("below debug")

        Dim text As String = IO.File.ReadAllText(file)
        Assert.Contains("ERROR", text)
        Assert.Contains("file test - boom", text)
        Assert.DoesNotContain("below debug", text)
    End Sub

    <Fact>
    Public Sub UnknownLevelIsRejected()
        ' A level name outside the known ones must make configuring fail with
        ' ConfigurationErrorsException, not fall back to a default.
        m_Section.Level.Value = "LOUD"
        Assert.Throws(Of System.Configuration.ConfigurationErrorsException)(Sub() CLogManager.ConfigureInteractiveExcel(m_Section))
    End Sub

End Class
