' Checks the Logging class and the log4net helpers. The facts cover a text log filtered by level
' with indented sections, switching the output method, the header written when logging is off, and
' an embedded log4net configuration whose indent converter prefixes messages. Each file-based fact
' writes into its own directory from TestDir.Make, so facts do not share a log file.
Imports System.Reflection
Imports log4net
Imports log4net.Appender
Imports VALRETIA.Framework.IO

Public Class LoggingTests
    ''' <summary>
    ''' A maximum level of 2 means messages at level 3 are dropped.
    ''' </summary>
    Private Shared Function NewLog(ByVal dir As String) As Logging
        Dim log As New Logging
        log.LoggingFilename = Path.Combine(dir, "test.log")
        log.LoggingLevelMax = 2
        Return log
    End Function

    <Fact>
    Public Sub WriteLogFiltersLevelsAndIndents()
        Dim dir As String = TestDir.Make()
        Dim log As Logging = NewLog(dir)
        log.StartLog("MyApp")
        log.WriteLog("Main", 1, "kept")
        log.WriteLog("Main", 3, "dropped")
        log.IndentLog("Sub", 2)
        log.WriteLog("inner")
        log.UnindentLog()
        log.WriteLog("outer")
        Dim lines As String() = File.ReadAllLines(log.LoggingFilename)
        Assert.Contains("***Start Logging Level 2 ***", lines(0))
        Assert.Equal("--- MyApp", lines(3))
        Assert.Matches("^[^ ]+:\(Main\[1\]\) kept$", lines(6))
        ' After IndentLog, messages carry two spaces and the new name and level. After
        ' UnindentLog, a message without name or level is expected as Main at level 0.
        Assert.Matches("^[^ ]+:  \(Sub\[2\]\) inner$", lines(7))
        Assert.Matches("^[^ ]+:\(Main\[0\]\) outer$", lines(8))
        Assert.Equal(9, lines.Length)
        ' KillLog deletes the file and reports True. Once the file is gone, a second call reports
        ' False.
        Assert.True(log.KillLog())
        Assert.False(File.Exists(log.LoggingFilename))
        Assert.False(log.KillLog())
    End Sub

    <Fact>
    Public Sub DebugOnlyLoggerSwitchesToTextfile()
        Dim log As New Logging(Logging.LogMethod.LogDebugOnly)
        log.LoggingMethod = Logging.LogMethod.LogToTextfile
        log.LoggingFilename = Path.Combine(TestDir.Make(), "test.log")
        log.StartLog("MyApp")
        log.WriteLog(0, "kept")
        Assert.Equal(Logging.LogMethod.LogToTextfile, log.LoggingMethod)
        Assert.Contains(File.ReadAllLines(log.LoggingFilename), Function(l) l.EndsWith(" kept"))
        log.LoggingMethod = Logging.LogMethod.LogDebugOnly
        Assert.Equal(Logging.LogMethod.LogDebugOnly, log.LoggingMethod)
    End Sub

    <Fact>
    Public Sub StartLogWithLevelZeroWritesOffHeader()
        Dim log As Logging = NewLog(TestDir.Make())
        ' With level 0 the header reads Logging OFF and is one line shorter. The level-1 message
        ' is dropped.
        log.LoggingLevelMax = 0
        log.StartLog("MyApp")
        log.WriteLog(1, "dropped")
        Dim lines As String() = File.ReadAllLines(log.LoggingFilename)
        Assert.Contains("***Logging OFF ***", lines(0))
        Assert.Equal(5, lines.Length)
    End Sub

    <Fact>
    Public Sub EmbeddedConfigWritesIndent()
        ' The configuration is read from an embedded resource of the test assembly. The fact
        ' expects its first appender to be a MemoryAppender whose layout prints the indent and
        ' then the message, so Indent 3 with "-" gives "---hello".
        LoggingHelper.LoadEmbeddedConfig("VALRETIA.Framework.Tests", "log4net.config", Assembly.GetExecutingAssembly())
        VALRETIAIndentConverter.IndentChar = "-"c
        VALRETIAIndentConverter.Indent = 3
        LogManager.GetLogger(GetType(LoggingTests)).Info("hello")
        Dim mem As MemoryAppender = LogManager.GetRepository(Assembly.GetExecutingAssembly()).GetAppenders()(0)
        Dim events = mem.GetEvents()
        Dim writer As New StringWriter
        mem.Layout.Format(writer, events(events.Length - 1))
        Assert.Equal("---hello", writer.ToString())
        ' A resource name the assembly does not contain is expected to throw ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() LoggingHelper.LoadEmbeddedConfig("VALRETIA.Framework.Tests", "missing.config", Assembly.GetExecutingAssembly()))
    End Sub
End Class
