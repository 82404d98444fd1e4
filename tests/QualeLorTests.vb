'One class, so that xunit runs the tests one at a time: AlraTroShared.SharedFolder is Shared state
Public Class QualeLorTests

    Private Const DateFormat As String = "yyyy-MM-ddTHH:mm:ss"

    ''' <summary>
    ''' xunit makes a new instance for each test, so every test gets its own folder, which does not
    ''' exist yet.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & IO.Path.DirectorySeparatorChar

    'Calls the service's Protected OnStart and OnStop as the service host does
    Private Class TestService
        Inherits Global.QualeLor.QualeLor
        Public Sub StartService()
            OnStart(New String() {})
        End Sub
        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    Public Sub New()
        ' Redirects every AlraTroShared path into Folder and switches tracing off, so no setting
        ' carries over from the previous test.
        AlraTroShared.SharedFolder = Folder
        AlraTroShared.SetTraceCommon("")
    End Sub

    Private Function Task(ByVal Name As String, ByVal Command As String, ByVal Arguments As String, ByVal Interval As String, ByVal RunDate As Date) As XElement
        Return <Task><Name><%= Name %></Name><Command><%= Command %></Command><Arguments><%= Arguments %></Arguments><Interval><%= Interval %></Interval><RunDate><%= RunDate.ToString(DateFormat) %></RunDate></Task>
    End Function

    'A time as schedule.xml holds it
    Private Function WholeSeconds(ByVal Value As Date) As Date
        ' Drops sub-second ticks, so 12:00:03.750 becomes 12:00:03 and the value compares equal
        ' after a round trip through DateFormat.
        Return Value.AddTicks(-(Value.Ticks Mod TimeSpan.TicksPerSecond))
    End Function

    Private Function Runs() As Integer
        ' One Run entry is written per task the engine starts.
        Return XDocument.Load(Folder & "ScheduleHistory.xml").Root.<Run>.Count()
    End Function

    <Fact>
    Public Sub StartMakesTheSharedFilesAndRunsNoTaskWithoutPlatform()
        Dim Service As New TestService
        ' The first start is expected to create the shared files even with no config.xml.
        Service.StartService()
        For Each Name As String In {"ScheduleHistory.xml", "schedule.xml", "printers.xml"}
            Assert.True(IO.File.Exists(Folder & Name), Name)
        Next
        'A task with no RunDate is due at once
        Call <Schedule><Task><Name>Due</Name><Command>touch</Command><Arguments><%= Folder & "due.txt" %></Arguments><Interval>1</Interval></Task></Schedule>.Save(Folder & "schedule.xml")
        ' Restarts with a task that has no RunDate. With no Platform in config.xml, the test
        ' expects no run and no history entry within the 2-second wait.
        Service.StartService()
        Threading.Thread.Sleep(2000)
        Service.StopService()
        Assert.False(IO.File.Exists(Folder & "due.txt"))
        Assert.Equal(0, Runs())
    End Sub

    <Fact>
    Public Sub PlatformServiceRunsTheDueTasksUntilStop()
        IO.Directory.CreateDirectory(Folder)
        Call <Config><Platform>Service</Platform></Config>.Save(Folder & "config.xml")
        ' Three seconds ahead, in whole seconds, so the RunDate the engine writes back can be
        ' compared exactly.
        Dim Due As Date = WholeSeconds(Now.AddSeconds(3))
        ' Touch and Empty are due together. Empty has no Command, so its start fails. Later falls
        ' due six seconds after them.
        Call <Schedule><%= Task("Touch", "touch", Folder & "touched.txt", "1", Due) %><%= Task("Empty", "", "", "5", Due) %><%= Task("Later", "touch", Folder & "later.txt", "1", Due.AddSeconds(6)) %></Schedule>.Save(Folder & "schedule.xml")
        Dim Service As New TestService
        Service.StartService()
        Dim Waited As New Stopwatch
        Waited.Start()
        ' Polls until the touch command has created its file, giving up after 10 seconds.
        Do Until IO.File.Exists(Folder & "touched.txt") OrElse Waited.ElapsedMilliseconds > 10000
            Threading.Thread.Sleep(200)
        Loop
        Service.StopService()
        Dim History As XElement = XDocument.Load(Folder & "ScheduleHistory.xml").Root
        ' History order follows schedule order because one pass handles the due tasks in turn.
        Assert.Equal({"Touch", "Empty"}, History.<Run>.Select(Function(Run) Run.<Name>.Value))
        Assert.Equal("Started", History.<Run>(0).<Result>.Value)
        ' Empty's Result must be an exception message, so it is neither empty nor "Started".
        Assert.DoesNotMatch("^(Started)?$", History.<Run>(1).<Result>.Value)
        Dim Schedule As XElement = XDocument.Load(Folder & "schedule.xml").Root
        ' Each run moves RunDate from Due, not from the time it ran: Touch to Due plus 1 minute
        ' and Empty to Due plus 5. Later is unchanged.
        Assert.Equal({Due.AddMinutes(1).ToString(DateFormat), Due.AddMinutes(5).ToString(DateFormat), Due.AddSeconds(6).ToString(DateFormat)}, Schedule.<Task>.Select(Function(Item) Item.<RunDate>.Value))
        ' Sleeps until nine seconds after Due, past Later's RunDate, to check that nothing runs
        ' after StopService.
        Threading.Thread.Sleep(CInt(Math.Max(0, (Due.AddSeconds(9) - Now).TotalMilliseconds)))
        Assert.False(IO.File.Exists(Folder & "later.txt"))
        Assert.Equal(2, Runs())
    End Sub

    <Fact>
    Public Sub DebugFileTracesTheStartIntoTheTracePage()
        IO.Directory.CreateDirectory(Folder)
        Call <DebugDoc><DebugValue>Service</DebugValue></DebugDoc>.Save(Folder & "debug.xml")
        Dim Service As New TestService
        Service.StartService()
        ' Starting with debug.xml present is expected to consume the file and write the trace
        ' page.
        Assert.False(IO.File.Exists(Folder & "debug.xml"))
        Service.StopService()
        Dim Page As String = IO.File.ReadAllText(Folder & "ServiceTrace.html")
        Assert.Contains("Service Trace Set On", Page)
        Assert.Contains("Schedule.xml created and saved", Page)
    End Sub

    <Fact>
    Public Sub GetNodeValueFallsBackToTheDefault()
        Dim xDoc As New clsSettingDoc
        xDoc.LoadDoc(Folder & "missing.xml", "Config")
        ' The missing file leaves a bare Config root with no Platform, so the default comes back.
        Assert.Equal("none", xDoc.GetNodeValue("Config", "Platform", "none"))
        IO.Directory.CreateDirectory(Folder)
        Call <Root><Config><Platform>Service</Platform></Config></Root>.Save(Folder & "settings.xml")
        xDoc.LoadDoc(Folder & "settings.xml", "Root")
        Assert.Equal("Service", xDoc.GetNodeValue("Config", "Platform", "none"))
        ' A missing parent and a missing child both fall back to the default.
        Assert.Equal("none", xDoc.GetNodeValue("Other", "Platform", "none"))
        Assert.Equal("none", xDoc.GetNodeValue("Config", "Other", "none"))
    End Sub

    <Fact>
    Public Sub CheckHistoryKeepsOrClearsTheHistory()
        IO.Directory.CreateDirectory(Folder)
        ' An existing history holding one run.
        Call <History><Run/></History>.Save(Folder & "ScheduleHistory.xml")
        AlraTroShared.CheckHistory(False)
        Assert.Equal(1, Runs())
        AlraTroShared.CheckHistory(True)
        Assert.Equal(0, Runs())
    End Sub

    <Fact>
    Public Sub RefreshRunDateSkipsMissedRuns()
        IO.Directory.CreateDirectory(Folder)
        Dim Before As Date = WholeSeconds(Now)
        Dim Old As Date = Before.AddDays(-3).AddMinutes(-7)
        ' Old is 4327 minutes late with Interval 60, so it moves 73 intervals (4380 minutes)
        ' forward. New has no RunDate, so it gets the current time.
        Call <Schedule><%= Task("Old", "touch", "", "60", Old) %><Task><Name>New</Name><Interval>5</Interval></Task></Schedule>.Save(Folder & "schedule.xml")
        Dim Engine As New clsScheduleEngine
        Engine.RefreshRunDate()
        Dim Dates As Date() = XDocument.Load(Folder & "schedule.xml").Root.<Task>.Select(Function(Item) Date.ParseExact(Item.<RunDate>.Value, DateFormat, Nothing)).ToArray()
        Assert.Equal(Old.AddMinutes(60 * 73), Dates(0))
        ' New's RunDate must fall between the whole second before the call and the moment after
        ' it.
        Assert.InRange(Dates(1), Before, Now)
    End Sub

End Class
