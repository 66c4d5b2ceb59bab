''' <summary>
''' The two database listeners against the SQL Server stand-in and its PostgreSQL database
''' (stubs/SqlServer/start.sh starts both).
''' </summary>
Public Class DatabaseListenerTests

    ''' <summary>
    ''' With -At and -F "|", psql prints each row as its fields joined by "|", and booleans as t or
    ''' f, for example report.prn|2|13|RAW|f. Rows are separated by newlines, and Trim drops the
    ''' final one. The sql is placed inside double quotes on the command line, so it must not
    ''' contain a double quote.
    ''' </summary>
    Private Shared Function Query(ByVal sql As String) As String
        Dim start As New ProcessStartInfo("psql", "-h 127.0.0.1 -U printmon -d printmon -At -F ""|"" -c """ & sql & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("PGPASSWORD") = "printmon"
        ' All of the output is read before WaitForExit, so a full output pipe cannot leave psql
        ' blocked while the test waits for it to exit.
        Using psql As Process = Process.Start(start)
            Dim rows As String = psql.StandardOutput.ReadToEnd().Trim()
            psql.WaitForExit()
            Return rows
        End Using
    End Function

    ''' <summary>
    ''' Polls every 200 ms for up to 20 s. The assertion that follows runs the query once more, so a
    ''' timeout fails with the last value seen.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal expected As String, ByVal sql As String)
        Dim deadline As Date = Date.Now.AddSeconds(20)
        While Query(sql) <> expected AndAlso Date.Now < deadline
            Thread.Sleep(200)
        End While
        Assert.Equal(expected, Query(sql))
    End Sub

    ' Traces the action and, for background calls, waits until one of the awaited texts is traced.
    Private Shared Function Traced(ByVal action As Action, ByVal ParamArray awaited() As String) As String
        ' The trace listener is removed in Finally, so captured output cannot leak into other
        ' tests even if the action throws. With no awaited texts the capture ends as soon as the
        ' action returns; otherwise it waits up to 20 s for any one of them. It does not fail on
        ' timeout, which leaves the verdict to the caller's assertions.
        Dim output As New StringWriter
        Dim listener As New TextWriterTraceListener(output)
        Trace.Listeners.Add(listener)
        Try
            action()
            Dim deadline As Date = Date.Now.AddSeconds(20)
            While awaited.Length > 0 AndAlso Not awaited.Any(Function(text) output.ToString().Contains(text)) AndAlso Date.Now < deadline
                Thread.Sleep(100)
            End While
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub ServiceAsShippedRecordsPrintersAndJobsInTheDatabase()
        ' Rows left by earlier runs are deleted, because the job query below looks for JobId = 1.
        Query("DELETE FROM PrintJobs WHERE PrinterName = 'OfficePrinter'; DELETE FROM Printers WHERE PrinterName = 'OfficePrinter'")
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim queue As String = Path.Combine(folder, "spool", "OfficePrinter")
        Directory.CreateDirectory(folder)
        ' mono-service writes its process id to the lock file and runs the service with folder as
        ' its directory. The test then waits for a printer row with JobCount 0, which proves the
        ' service is up before any job file is written.
        Process.Start("mono-service", "-l:" & folder & "/lock -d:" & folder & " " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrinterMonitorService.exe")).WaitForExit()
        Const Printer As String = "SELECT ServerName, JobCount FROM Printers WHERE PrinterName = 'OfficePrinter'"
        WaitFor(Environment.MachineName & "|0", Printer)

        ' The file is written outside the queue and then moved in, so the job appears complete.
        ' "page 1", a form feed and "page 2" make 6 + 1 + 6 = 13 bytes and 2 pages. Appending a
        ' form feed and "page 3" later adds 7 bytes, giving 20 bytes and 3 pages.
        File.WriteAllText(Path.Combine(folder, "report.prn"), "page 1" & vbFormFeed & "page 2")
        Process.Start("mv", Path.Combine(folder, "report.prn") & " " & queue).WaitForExit()
        Const Job As String = "SELECT Document, Pages, JobSize, DataType, Deleted FROM PrintJobs WHERE PrinterName = 'OfficePrinter' AND JobId = 1"
        WaitFor("report.prn|2|13|RAW|f", Job)
        WaitFor(Environment.MachineName & "|1", Printer)
        Process.Start("mv", Path.Combine(queue, "report.prn") & " " & Path.Combine(queue, "renamed.prn")).WaitForExit()
        WaitFor("renamed.prn|2|13|RAW|f", Job)
        File.AppendAllText(Path.Combine(queue, "renamed.prn"), vbFormFeed & "page 3")
        WaitFor("renamed.prn|3|20|RAW|f", Job)
        File.Delete(Path.Combine(queue, "renamed.prn"))
        ' A deleted job keeps its row with Deleted set to t, while the printer's JobCount returns
        ' to 0.
        WaitFor("renamed.prn|3|20|RAW|t", Job)
        WaitFor(Environment.MachineName & "|0", Printer)

        ' SIGTERM goes to the id in the lock file. The test then waits up to 10 s for the lock
        ' file to disappear before reading the service log for the stop trace.
        Process.Start("kill", "-TERM " & File.ReadAllText(Path.Combine(folder, "lock")).Trim()).WaitForExit()
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While File.Exists(Path.Combine(folder, "lock")) AndAlso Date.Now < deadline
            Thread.Sleep(100)
        End While
        Assert.Contains("PrintJobMonitorDatabaseListener: OnStopService", File.ReadAllText(Path.Combine(folder, "PrinterMonitorService.log")))
    End Sub

    <Fact>
    Public Sub RefusedLoginIsTracedNotThrown()
        Dim listener As New PrinterMonitorDatabaseListener
        ' The wrong password must show up in the trace. An exception escaping the setter would
        ' fail the test.
        Dim log As String = Traced(Sub() listener.CommandLine = "server=127.0.0.1;database=printmon;uid=printmon;pwd=wrong")
        Assert.Contains("Login failed for user 'printmon'", log)
    End Sub

    <Fact>
    Public Sub ProcedureErrorReachesTheSqlExceptionHandler()
        Dim listener As New PrinterMonitorDatabaseListener
        ' The postgres database accepts this login but lacks the procedures, so the call fails
        ' inside the procedure. The trace is expected to show the procedure name and each
        ' parameter, with a Nothing Location shown as (1024).
        listener.CommandLine = "server=127.0.0.1;database=postgres;uid=printmon;pwd=printmon"
        Dim log As String = Traced(Sub() listener.OnPrinterInformationChanged("Nowhere", Nothing, "", 0, True, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, "", "", "", "", "", "", "", ""))
        Assert.Contains("OnPrinterInformationChanged: procedure onprinterinformationchanged(", log)
        Assert.Contains("@PrinterName=Nowhere", log)
        Assert.Contains("@Location=(1024)", log)
    End Sub

    <Fact>
    Public Sub BackgroundCallFailuresAreTracedNotReportedAsCompleted()
        Dim refused As New PrintJobMonitorDatabaseListener
        refused.CommandLine = "server=127.0.0.1;database=printmon;uid=printmon;pwd=wrong"
        ' The wait ends at whichever awaited text appears first. The assertions then require the
        ' login failure and no completion message.
        Dim log As String = Traced(Sub() refused.OnJobSet("Nowhere", "user", "doc", "pc", 1, 1, Date.Now, "", 0, False, False, False, False, False, False, False, False, False, 0, 0, 1), "OnJobSet completed", "Login failed")
        Assert.Contains("Login failed for user 'printmon'", log)
        Assert.DoesNotContain("OnJobSet completed", log)

        Dim missing As New PrintJobMonitorDatabaseListener
        missing.CommandLine = "server=127.0.0.1;database=postgres;uid=printmon;pwd=printmon"
        ' A Nothing Document is expected to be traced as @Document=(255).
        log = Traced(Sub() missing.OnJobAdded("Nowhere", "user", Nothing, "pc", 1, 1, Date.Now, "", False, False, "", "", False, False, False, False, False, False, False, False, False, "RAW", 0, 0, 0, 0, "", "", "", "", 0, 0, 1), "OnJobAdd completed", "Object reference")
        Assert.Contains("OnJobAdded: procedure onjobadded(", log)
        Assert.Contains("@Document=(255)", log)
    End Sub
End Class
