''' <summary>
''' Checks that the configuration readers key and type the test's listeners, and runs the service in
''' process from start to stop. HostedService exposes the protected OnStart and OnStop so a test can
''' drive them directly. The recording listeners append each callback to the shared
''' RecordingPrinterListener.Calls list. The end-to-end test moves a job file through the
''' TestPrinter spool queue and waits after each step until the list reaches the expected count, so
''' the final assertion sees every call in order.
''' </summary>
Public Class PrinterMonitoringServiceTests

    ''' <summary>
    ''' Starts and stops the service as the service host does.
    ''' </summary>
    Private Class HostedService
        Inherits PrinterMonitoringService
        Public Sub Start()
            OnStart(New String() {})
        End Sub
        ''' <summary>
        ''' Shadows is needed because ServiceBase already has a Stop. Calling OnStop directly
        ''' bypasses the service controller.
        ''' </summary>
        Public Shadows Sub [Stop]()
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub ReadersKeyAndTypeTheConfiguredListenersAndSkipUnexpectedNodes()
        Dim printerListeners As NamedListenerDictionary = PrinterEventListenersSectionReader.GetPrinterEventListenersNamedListenerDictionary()
        Assert.Equal(New String() {"recorder"}, printerListeners.Keys.ToArray())
        Assert.Equal(ListenerTypes.PrinterEventListener, printerListeners("recorder").ListenerType)
        Assert.IsType(Of RecordingPrinterListener)(printerListeners("recorder").Instance)
        Assert.Equal("printer options", RecordingPrinterListener.LastCommandLine)
        Dim jobListener As NamedListener = PrintJobEventListenersSectionReader.GetPrintJobNamedListenerDictionary()("recorder")
        Assert.Equal(ListenerTypes.PrintJobEventListener, jobListener.ListenerType)
        Assert.Equal("job options", jobListener.CommandLine)
        Dim printers As Collection = MonitoredPrintersSectionReader.GetMonitoredPrintersCollection()
        Assert.Equal("TestPrinter", CType(printers(1), MonitoredPrinter).DeviceName)
    End Sub

    <Fact>
    Public Sub JobFileInTheSpoolFolderReachesTheListenersUntilTheServiceStops()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' The test expects the TestPrinter queue under spool in this folder, so the service is
        ' started with the folder as the current directory.
        Environment.CurrentDirectory = folder
        Dim service As New HostedService
        service.Start()
        Dim queue As String = Path.Combine(folder, "spool", "TestPrinter")
        File.WriteAllText(Path.Combine(folder, "report.prn"), "page 1" & vbFormFeed & "page 2")
        File.Move(Path.Combine(folder, "report.prn"), Path.Combine(queue, "report.prn"))
        ' Three calls are expected: the start-up printer event, Added, and a printer event with
        ' jobs=1.
        WaitForCalls(3)
        ' Mono's File.Move links and unlinks; a rename as users make it is mv's rename(2).
        Process.Start("mv", Path.Combine(queue, "report.prn") & " " & Path.Combine(queue, "renamed.prn")).WaitForExit()
        WaitForCalls(4)
        File.AppendAllText(Path.Combine(queue, "renamed.prn"), vbFormFeed & "page 3")
        WaitForCalls(5)
        File.Delete(Path.Combine(queue, "renamed.prn"))
        ' Deleting produces two calls, Deleted and a printer event with jobs=0, bringing the total
        ' from 5 to 7.
        WaitForCalls(7)
        service.Stop()

        Dim user As String = Environment.UserName & "@" & Environment.MachineName
        Assert.Equal(New String() {
            "Printer TestPrinter jobs=0 server=",
            "Added RAW " & user & " TestPrinter report.prn pages=2 size=13 id=1",
            "Printer TestPrinter jobs=1 server=",
            "Set TestPrinter renamed.prn pages=2 size=13 id=1",
            "Written TestPrinter renamed.prn pages=3 size=20 id=1",
            "Deleted TestPrinter renamed.prn pages=3 size=20 id=1",
            "Printer TestPrinter jobs=0 server=",
            "Stop printer listener",
            "Stop job listener"}, RecordingPrinterListener.Calls.ToArray())
    End Sub

    ''' <summary>
    ''' Gives up silently after 10 s. A missing call then shows up in the caller's list assertion
    ''' instead.
    ''' </summary>
    Private Shared Sub WaitForCalls(ByVal count As Integer)
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While RecordingPrinterListener.Calls.Count < count AndAlso Date.Now < deadline
            Thread.Sleep(50)
        End While
    End Sub
End Class
