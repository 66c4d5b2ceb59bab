''' <summary>
''' The Windows service: one printer monitor per configured printer, whose events are handed to
''' every configured listener of the matching type.
''' </summary>
Public Class PrinterMonitoringService
    Inherits ServiceBase

    ''' <summary>
    ''' Set by the ApplicationTracing switch in the application's configuration file.
    ''' </summary>
    Public Shared ApplicationTracing As New TraceSwitch("ApplicationTracing", "Printer monitor service tracing")

    ''' <summary>
    ''' Holds every monitor created in OnStart so that OnStop can dispose each one. Clearing it
    ''' afterwards means a later OnStart begins with an empty list.
    ''' </summary>
    Private _Monitors As New List(Of PrinterMonitorComponent)
    ''' <summary>
    ''' Stays Nothing until OnStart reads the configuration; Listeners treats Nothing as no
    ''' listeners, so an event or OnStop seen before then reaches nobody.
    ''' </summary>
    Private _PrinterListeners As NamedListenerDictionary
    Private _PrintJobListeners As NamedListenerDictionary

    ''' <summary>
    ''' ServiceBase.Run hands this instance to the service host and returns only when the service
    ''' has stopped.
    ''' </summary>
    Public Shared Sub Main()
        ServiceBase.Run(New PrinterMonitoringService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        If ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnStart", Me.GetType.ToString)
        ' Both listener dictionaries are filled before any monitor is switched on. Otherwise the
        ' first events raised would find Nothing here and be dropped without error.
        _PrinterListeners = PrinterEventListenersSectionReader.GetPrinterEventListenersNamedListenerDictionary()
        _PrintJobListeners = PrintJobEventListenersSectionReader.GetPrintJobNamedListenerDictionary()
        Dim printer As MonitoredPrinter
        For Each printer In MonitoredPrintersSectionReader.GetMonitoredPrintersCollection()
            ' The handlers are attached and the monitor is added to _Monitors before Monitoring is
            ' set. The first printer-information event, such as the jobs=0 call the tests expect,
            ' is therefore neither missed nor raised by a monitor that OnStop could not dispose.
            Dim monitor As New PrinterMonitorComponent(printer.DeviceName)
            AddHandler monitor.PrinterInformationChanged, AddressOf OnPrinterInformationChanged
            AddHandler monitor.JobAdded, AddressOf OnJobAdded
            AddHandler monitor.JobSet, AddressOf OnJobSet
            AddHandler monitor.JobWritten, AddressOf OnJobWritten
            AddHandler monitor.JobDeleted, AddressOf OnJobDeleted
            _Monitors.Add(monitor)
            monitor.Monitoring = True
        Next
    End Sub

    ''' <summary>
    ''' Monitors are disposed before any listener hears OnStopService, so no event should reach a
    ''' listener after it was told to stop. Printer listeners are stopped before job listeners, the
    ''' order the tests check.
    ''' </summary>
    Protected Overrides Sub OnStop()
        If ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnStop", Me.GetType.ToString)
        Dim monitor As PrinterMonitorComponent
        For Each monitor In _Monitors
            monitor.Dispose()
        Next
        _Monitors.Clear()
        Dim listener As PrinterMonitorListenerBase
        For Each listener In Listeners(Of PrinterMonitorListenerBase)(_PrinterListeners)
            listener.OnStopService()
        Next
        Dim jobListener As PrintJobMonitorListenerBase
        For Each jobListener In Listeners(Of PrintJobMonitorListenerBase)(_PrintJobListeners)
            jobListener.OnStopService()
        Next
    End Sub

    ''' <summary>
    ''' The configured listeners that could be created; Instance traces and skips the others.
    ''' </summary>
    Private Shared Iterator Function Listeners(Of T As Class)(ByVal dictionary As NamedListenerDictionary) As IEnumerable(Of T)
        ' Returning from an iterator ends the sequence, so a Nothing dictionary yields an empty
        ' sequence instead of throwing.
        If dictionary Is Nothing Then Return
        Dim named As NamedListener
        For Each named In dictionary.Values
            ' An Instance that is Nothing, or one that does not derive from T, gives Nothing from
            ' TryCast and is skipped. Because this is an iterator, Instance is read anew on each
            ' enumeration.
            Dim listener As T = TryCast(named.Instance, T)
            If listener IsNot Nothing Then Yield listener
        Next
    End Function

    Private Sub OnPrinterInformationChanged(ByVal sender As Object, ByVal e As PrinterEventArgs)
        ' The PrinterInformation is flattened into positional arguments. Their order must match
        ' the listener's OnPrinterInformationChanged signature exactly, because many neighbouring
        ' ones share a type and a swap would still compile.
        Dim p As PrinterInformation = e.PrinterInformation
        Dim listener As PrinterMonitorListenerBase
        For Each listener In Listeners(Of PrinterMonitorListenerBase)(_PrinterListeners)
            listener.OnPrinterInformationChanged(p.PrinterName, p.Location, p.Comment, p.JobCount, p.IsReady, p.IsDoorOpen, p.IsInError, p.IsInitialising, p.IsAwaitingManualFeed, p.IsOutOfToner, p.IsUnavailable, p.IsOffline, p.IsOutOfMemory, p.IsOutputBinFull, p.IsPaperJammed, p.IsOutOfPaper, p.IsPaused, p.IsDeletingJob, p.IsInPowerSave, p.IsPrinting, p.IsWaitingOnUserIntervention, p.IsWarmingUp, p.ServerName, p.ShareName, p.PortName, p.DriverName, p.SeperatorFilename, p.PrintProcessor, p.DefaultDataType, p.Parameters)
        Next
    End Sub

    Private Sub OnJobAdded(ByVal sender As Object, ByVal e As PrintJobEventArgs)
        Dim j As PrintJob = e.PrintJob
        Dim listener As PrintJobMonitorListenerBase
        For Each listener In Listeners(Of PrintJobMonitorListenerBase)(_PrintJobListeners)
            ' Only JobAdded passes page-setup fields such as PaperType, DataType and resolution.
            ' The other three job events pass Status and PagesPrinted in their place.
            listener.OnJobAdded(j.PrinterName, j.Username, j.Document, j.Machinename, j.Pages, j.Copies, j.Submitted, j.PaperType, j.Landscape, j.Colour, j.PaperSource, j.PrinterResolution, j.Paused, j.Deleted, j.Deleting, j.Printed, j.Printing, j.InError, j.Offline, j.PaperOut, j.UserInterventionRequired, j.DataType, j.PaperWidth, j.PaperHeight, j.PrinterResolutionX, j.PrinterResolutionY, j.NotifyUserName, j.PrintProcessorName, j.DriverName, j.Parameters, j.QueuedTime, j.JobSize, j.JobId)
        Next
    End Sub

    Private Sub OnJobSet(ByVal sender As Object, ByVal e As PrintJobEventArgs)
        Dim j As PrintJob = e.PrintJob
        Dim listener As PrintJobMonitorListenerBase
        For Each listener In Listeners(Of PrintJobMonitorListenerBase)(_PrintJobListeners)
            ' Set, Written and Deleted share one argument list, so a change to one of these three
            ' calls usually belongs in all of them.
            listener.OnJobSet(j.PrinterName, j.Username, j.Document, j.Machinename, j.Pages, j.Copies, j.Submitted, j.Status, j.PagesPrinted, j.Paused, j.Deleted, j.Deleting, j.Printed, j.Printing, j.InError, j.Offline, j.PaperOut, j.UserInterventionRequired, j.QueuedTime, j.JobSize, j.JobId)
        Next
    End Sub

    Private Sub OnJobWritten(ByVal sender As Object, ByVal e As PrintJobEventArgs)
        Dim j As PrintJob = e.PrintJob
        Dim listener As PrintJobMonitorListenerBase
        For Each listener In Listeners(Of PrintJobMonitorListenerBase)(_PrintJobListeners)
            listener.OnJobWritten(j.PrinterName, j.Username, j.Document, j.Machinename, j.Pages, j.Copies, j.Submitted, j.Status, j.PagesPrinted, j.Paused, j.Deleted, j.Deleting, j.Printed, j.Printing, j.InError, j.Offline, j.PaperOut, j.UserInterventionRequired, j.QueuedTime, j.JobSize, j.JobId)
        Next
    End Sub

    Private Sub OnJobDeleted(ByVal sender As Object, ByVal e As PrintJobEventArgs)
        Dim j As PrintJob = e.PrintJob
        Dim listener As PrintJobMonitorListenerBase
        For Each listener In Listeners(Of PrintJobMonitorListenerBase)(_PrintJobListeners)
            listener.OnJobDeleted(j.PrinterName, j.Username, j.Document, j.Machinename, j.Pages, j.Copies, j.Submitted, j.Status, j.PagesPrinted, j.Paused, j.Deleted, j.Deleting, j.Printed, j.Printing, j.InError, j.Offline, j.PaperOut, j.UserInterventionRequired, j.QueuedTime, j.JobSize, j.JobId)
        Next
    End Sub
End Class
