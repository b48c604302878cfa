''' <summary>A Service1 in this process; its settings and log lie beside the tests.</summary>
Public Class ServiceTests
    Private ReadOnly service As New Service1
    ''' <summary>
    ''' These files in the test directory are shared by all tests in the class, so each test that
    ''' ticks first writes or deletes the settings file.
    ''' </summary>
    Private ReadOnly settingsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ETPOS_Info.xml")
    Private ReadOnly logFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Exportlog.Log")

    Public Sub New()
        ' With the timer stopped, only Tick starts exports, so each test sees just the runs it
        ' asks for.
        service.TimeRunInterval.Stop()
    End Sub

    ''' <summary>Writes ETPOS_Info.xml with its inline schema, one row for each (dealer, showroom, location).</summary>
    Friend Shared Sub WriteSettings(ByVal file As String, ParamArray rows()() As Object)
        Dim settings As New DataSet("ETPOS_Info")
        Dim table As DataTable = settings.Tables.Add("Info")
        table.Columns.Add("Dealer_id", GetType(Integer))
        table.Columns.Add("Showroom_id", GetType(Integer))
        table.Columns.Add("Location", GetType(String))
        For Each values() As Object In rows
            table.Rows.Add(values)
        Next
        settings.WriteXml(file, XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' A fresh randomly named folder starts empty, so a later GetFiles counts only the files this
    ''' test's tick wrote.
    ''' </summary>
    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs one tick on its own thread, as the timer does: its Catch aborts the thread.</summary>
    Private Sub Tick()
        Dim worker As New Thread(AddressOf service.Customer_Data)
        worker.Start()
        ' Join holds the test until the tick ends, finished or aborted, before any assertion reads
        ' a file.
        worker.Join()
    End Sub

    <Fact>
    Public Sub TickExportsEachCustomerOfTheLastRowsShowroom()
        Dim folder As String = NewFolder()
        Dim earlier As String = NewFolder()
        ' The rows are dealer 1 showroom 2 into earlier, then dealer 1 showroom 1 into folder;
        ' only the last row is expected to export.
        WriteSettings(settingsFile, New Object() {1, 2, earlier}, New Object() {1, 1, folder})
        Tick()
        ' GetFiles has no fixed order, hence the ordinal sort, which puts O before S; the customer
        ' O/Brien is expected under a file name with the slash turned into an underscore.
        Assert.Equal(New String() {"O_Brien Ann.xml", "Smith John.xml"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.Empty(Directory.GetFiles(earlier))
        Dim written As New DataSet
        written.ReadXml(Path.Combine(folder, "Smith John.xml"))
        Assert.Equal("Smith", written.Tables(0).Rows.Cast(Of DataRow).Single()("Last_name"))
    End Sub

    <Fact>
    Public Sub TicksDropTheirFinishedThreads()
        File.Delete(settingsFile)
        service.TimeRunInterval.Interval = 20
        service.TimeRunInterval.Start()
        Thread.Sleep(1000)
        service.TimeRunInterval.Stop()
        Dim pool As ArrayList = GetType(Service1).GetField("myThreadpool", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(service)
        ' A 20 ms timer ticks dozens of times in that second, so at most 10 entries means finished
        ' threads leave myThreadpool, which is read by reflection under that exact name.
        Assert.InRange(pool.Count, 1, 10)
    End Sub

    <Fact>
    Public Sub TickWithoutSettingsLogsAnError()
        File.Delete(settingsFile)
        Tick()
        Assert.Contains("] Error:", File.ReadAllLines(logFile).Last())
    End Sub

    <Fact>
    Public Sub LogIsStartedAfreshOnlyWhenMoreThanSevenDaysOld()
        File.Delete(settingsFile)
        ' Backdated eight days, past the seven-day limit, the log must be started anew, leaving
        ' only this tick's line.
        File.WriteAllText(logFile, "old" & vbCrLf)
        File.SetLastWriteTime(logFile, DateTime.Now.AddDays(-8))
        Tick()
        Assert.Single(File.ReadAllLines(logFile))
        ' At exactly seven days the tick must append instead, giving two lines.
        File.SetLastWriteTime(logFile, DateTime.Now.AddDays(-7))
        Tick()
        Assert.Equal(2, File.ReadAllLines(logFile).Length)
    End Sub
End Class

''' <summary>The service started under mono-service as the README does, then stopped through its lock file.</summary>
Public Class ServiceHostTests
    <Fact>
    Public Sub StartsExportsOnTheTimerAndStops()
        Dim folder As String = ServiceTests.NewFolder()
        For Each name As String In New String() {"lanvoNia.exe", "lanvoNia.exe.config"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        Dim export As String = Directory.CreateDirectory(Path.Combine(folder, "export")).FullName
        ServiceTests.WriteSettings(Path.Combine(folder, "ETPOS_Info.xml"), New Object() {1, 1, export})
        Dim lockFile As String = Path.Combine(folder, "lanvoNia.lock")
        ' mono-service writes the host's process id into the -l lock file, and that content is
        ' passed to kill below to stop the service.
        Dim start As New ProcessStartInfo("mono-service", "--debug -l:" & lockFile & " " & Path.Combine(folder, "lanvoNia.exe")) With {.WorkingDirectory = folder, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using host As Process = Process.Start(start)
            Try
                Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
                ' Polls every 200 ms, for at most 30 seconds, until both customers of dealer 1
                ' showroom 1 exist; a timeout just falls through to failing asserts.
                While Directory.GetFiles(export).Length < 2 AndAlso DateTime.Now < deadline
                    Thread.Sleep(200)
                End While
                Process.Start("kill", File.ReadAllText(lockFile).Trim()).WaitForExit()
            Finally
                ' If the host has not exited within 10 seconds, or reading the lock file threw, it
                ' is killed here.
                If Not host.WaitForExit(10000) Then host.Kill()
            End Try
        End Using
        Assert.Equal(2, Directory.GetFiles(export).Length)
        Dim log() As String = File.ReadAllLines(Path.Combine(folder, "Exportlog.Log"))
        Assert.EndsWith("] Export Customer - Export Customer Data Started.", log.First())
        Assert.EndsWith("] Export Customer - Export Customer Data Stoped.", log.Last())
    End Sub
End Class
