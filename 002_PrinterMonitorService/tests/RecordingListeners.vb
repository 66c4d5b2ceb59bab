''' <summary>
''' Listeners named in the test's App.config: each call is recorded as one line of text.
''' </summary>
Public Class RecordingPrinterListener
    Inherits PrinterMonitorListenerBase

    ''' <summary>
    ''' Both recording classes append to this one list, so the test reads one ordered record of
    ''' printer and job calls. Every write locks on the list itself.
    ''' </summary>
    Public Shared ReadOnly Calls As New List(Of String)
    ''' <summary>
    ''' Lets the reader test see the command line that the configuration gave this listener.
    ''' </summary>
    Public Shared LastCommandLine As String

    ''' <summary>
    ''' Only the most recent value is kept, and it is shared by every instance.
    ''' </summary>
    Public Overrides WriteOnly Property CommandLine As String
        Set(value As String)
            LastCommandLine = value
        End Set
    End Property

    Public Overrides Sub OnPrinterInformationChanged(PrinterName As String, Location As String, Comment As String, JobCount As Integer, IsReady As Boolean, IsDoorOpen As Boolean, IsInError As Boolean, IsInitialising As Boolean, IsAwaitingManualFeed As Boolean, IsOutOfToner As Boolean, IsUnavailable As Boolean, IsOffline As Boolean, IsOutOfMemory As Boolean, IsOutputBinFull As Boolean, IsPaperJammed As Boolean, IsOutOfPaper As Boolean, IsPaused As Boolean, IsDeletingJob As Boolean, IsInPowerSave As Boolean, IsPrinting As Boolean, IsWaitingOnUserIntervention As Boolean, IsWarmingUp As Boolean, ServerName As String, ShareName As String, PortName As String, DriverName As String, SeperatorFilename As String, PrintProcessor As String, DefaultDataType As String, Parameters As String)
        SyncLock Calls
            ' For example "Printer TestPrinter jobs=0 server=" when ServerName is empty.
            Calls.Add("Printer " & PrinterName & " jobs=" & JobCount & " server=" & ServerName)
        End SyncLock
    End Sub

    Public Overrides Sub OnStopService()
        SyncLock Calls
            Calls.Add("Stop printer listener")
        End SyncLock
    End Sub
End Class

Public Class RecordingJobListener
    Inherits PrintJobMonitorListenerBase

    ''' <summary>
    ''' The value is ignored. The reader test checks the job listener's command line through its
    ''' NamedListener instead.
    ''' </summary>
    Public Overrides WriteOnly Property CommandLine As String
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Produces lines such as "Set TestPrinter renamed.prn pages=2 size=13 id=1". The lock on Calls
    ''' keeps these appends from interleaving with the printer listener's.
    ''' </summary>
    Private Sub Record(ByVal what As String, ByVal PrinterName As String, ByVal Document As String, ByVal Pages As Integer, ByVal JobSize As Integer, ByVal JobId As Integer)
        SyncLock RecordingPrinterListener.Calls
            RecordingPrinterListener.Calls.Add(what & " " & PrinterName & " " & Document & " pages=" & Pages & " size=" & JobSize & " id=" & JobId)
        End SyncLock
    End Sub

    Public Overrides Sub OnJobAdded(PrinterName As String, Username As String, Document As String, Machinename As String, Pages As Integer, Copies As Integer, Submitted As Date, PaperType As String, Landscape As Boolean, Colour As Boolean, PaperSource As String, PrinterResolution As String, Paused As Boolean, Deleted As Boolean, Deleting As Boolean, Printed As Boolean, Printing As Boolean, InError As Boolean, Offline As Boolean, PaperOut As Boolean, UserInterventionRequired As Boolean, DataType As String, PaperWidth As Integer, PaperHeight As Integer, PrinterResolutionX As Integer, PrinterResolutionY As Integer, NotifyUserName As String, PrintProcessorName As String, DriverName As String, Parameters As String, QueuedTime As Integer, JobSize As Integer, JobId As Integer)
        ' The Added line also carries the data type and user@machine, for example "Added RAW
        ' user@host". This lets the test check that the job's owner and format were filled in.
        Record("Added " & DataType & " " & Username & "@" & Machinename, PrinterName, Document, Pages, JobSize, JobId)
    End Sub

    Public Overrides Sub OnJobDeleted(PrinterName As String, Username As String, Document As String, Machinename As String, Pages As Integer, Copies As Integer, Submitted As Date, Status As String, PagesPrinted As Integer, Paused As Boolean, Deleted As Boolean, Deleting As Boolean, Printed As Boolean, Printing As Boolean, InError As Boolean, Offline As Boolean, PaperOut As Boolean, UserInterventionRequired As Boolean, QueuedTime As Integer, JobSize As Integer, JobId As Integer)
        Record("Deleted", PrinterName, Document, Pages, JobSize, JobId)
    End Sub

    Public Overrides Sub OnJobSet(PrinterName As String, Username As String, Document As String, Machinename As String, Pages As Integer, Copies As Integer, Submitted As Date, Status As String, PagesPrinted As Integer, Paused As Boolean, Deleted As Boolean, Deleting As Boolean, Printed As Boolean, Printing As Boolean, InError As Boolean, Offline As Boolean, PaperOut As Boolean, UserInterventionRequired As Boolean, QueuedTime As Integer, JobSize As Integer, JobId As Integer)
        Record("Set", PrinterName, Document, Pages, JobSize, JobId)
    End Sub

    Public Overrides Sub OnJobWritten(PrinterName As String, Username As String, Document As String, Machinename As String, Pages As Integer, Copies As Integer, Submitted As Date, Status As String, PagesPrinted As Integer, Paused As Boolean, Deleted As Boolean, Deleting As Boolean, Printed As Boolean, Printing As Boolean, InError As Boolean, Offline As Boolean, PaperOut As Boolean, UserInterventionRequired As Boolean, QueuedTime As Integer, JobSize As Integer, JobId As Integer)
        Record("Written", PrinterName, Document, Pages, JobSize, JobId)
    End Sub

    ''' <summary>
    ''' Recorded last in a normal stop, because the service stops printer listeners before job
    ''' listeners.
    ''' </summary>
    Public Overrides Sub OnStopService()
        SyncLock RecordingPrinterListener.Calls
            RecordingPrinterListener.Calls.Add("Stop job listener")
        End SyncLock
    End Sub
End Class
