''' <summary>
''' Records print-job events in a SQL Server database by passing each event's job details to a
''' stored procedure. The connection string comes in through the CommandLine setter. It is the only
''' state an instance keeps, and it must be set before any job event arrives. Each of the four
''' overridden event handlers wraps its matching worker in a delegate and starts it with
''' BeginInvoke, so the database work runs on a thread-pool thread while the handler returns. Each
''' worker opens its own connection, fills a stored-procedure command with named parameters, runs
''' it, traces any SQL error and closes the connection. A paired completion callback then ends the
''' call through the delegate passed as state, which surfaces and traces any exception the worker
''' did not catch itself.
''' </summary>
Public Class PrintJobMonitorDatabaseListener
    Inherits PrintJobMonitorListenerBase
    ''' <summary>
    ''' Each worker creates its command from one of these names with CommandType.StoredProcedure.
    ''' Each procedure must exist in the database the connection string points to, and it must
    ''' accept parameters named exactly as the matching worker adds them.
    ''' </summary>
    Private Const JobAddedStoredProcName As String = "OnJobAdded"
    Private Const JobSetStoredProcName As String = "OnJobSet"
    Private Const JobWrittenStoredProcName As String = "OnJobWritten"
    Private Const JobDeletedStoredProcName As String = "OnJobDeleted"
    ''' <summary>
    ''' Only CommandLine writes this field. Every worker reads it to build a fresh SqlConnection, so
    ''' concurrent pool threads only ever read it.
    ''' </summary>
    Private _ConnectionString As String

    ''' <summary>
    ''' These are the declared VarChar lengths for the four text parameters that every worker sends
    ''' with an explicit size. A longer value is cut to this many characters when the parameter is
    ''' sent, so a wider column in the database also needs the matching constant raised here.
    ''' </summary>
    Const FIELDSIZE_PRINTERNAME As Integer = 220
    Const FIELDSIZE_USERNAME As Integer = 255
    Const FIELDSIZE_DOCUMENTNAME As Integer = 255
    Const FIELDSIZE_MACHINENAME As Integer = 255

    Sub New()
        ' Nothing else is prepared here; the connection string is supplied afterwards through
        ' CommandLine.
        MyBase.New()
    End Sub
    ''' <summary>
    ''' The value set here is used unchanged as the SQL connection string and is not checked. A bad
    ''' string first shows up when a worker calls Open on a pool thread, and that exception is
    ''' traced by the worker's completion callback.
    ''' </summary>
    Public Overrides WriteOnly Property CommandLine() As String
        Set(ByVal Value As String)
            ' Only a fixed placeholder is traced here, so the connection string's contents never
            ' reach the trace listeners, even under verbose tracing.
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("CommandLine(<connection string>)", Me.GetType.ToString)
            Me._ConnectionString = Value
        End Set
    End Property

#Region "Asynch Deconstructors"
    ''' <summary>
    ''' Its parameter list mirrors AsynchJobAdded exactly, which lets AddressOf bind that method and
    ''' gives BeginInvoke its typed argument list, followed by the callback and state parameters.
    ''' Adding a job field means changing this delegate, OnJobAdded, its BeginInvoke call and
    ''' AsynchJobAdded together.
    ''' </summary>
    Public Delegate Sub JobAddedEvent( _
                    ByVal PrinterName As String, _
                    ByVal Username As String, _
                    ByVal Document As String, _
                    ByVal Machinename As String, _
                    ByVal Pages As Integer, _
                    ByVal Copies As Integer, _
                    ByVal Submitted As Date, _
                    ByVal PaperType As String, _
                    ByVal Landscape As Boolean, _
                    ByVal Colour As Boolean, _
                    ByVal PaperSource As String, _
                    ByVal PrinterResolution As String, _
                    ByVal Paused As Boolean, _
                    ByVal Deleted As Boolean, _
                    ByVal Deleting As Boolean, _
                    ByVal Printed As Boolean, _
                    ByVal Printing As Boolean, _
                    ByVal InError As Boolean, _
                    ByVal Offline As Boolean, _
                    ByVal PaperOut As Boolean, _
                    ByVal UserInterventionRequired As Boolean, _
                    ByVal DataType As String, _
                    ByVal PaperWidth As Integer, _
                    ByVal PaperHeight As Integer, _
                    ByVal PrinterResolutionX As Integer, _
                    ByVal PrinterResolutionY As Integer, _
                    ByVal NotifyUserName As String, _
                    ByVal PrintProcessorName As String, _
                    ByVal DriverName As String, _
                    ByVal Parameters As String, _
                    ByVal QueuedTime As Integer, _
                    ByVal JobSize As Integer, _
                    ByVal JobId As Integer)

    ''' <summary>
    ''' Runs on the caller's thread for each added job and returns as soon as the worker is queued.
    ''' No database result or SQL error comes back to the caller, because that work happens later on
    ''' a pool thread.
    ''' </summary>
    Public Overrides Sub OnJobAdded( _
                    ByVal PrinterName As String, _
                    ByVal Username As String, _
                    ByVal Document As String, _
                    ByVal Machinename As String, _
                    ByVal Pages As Integer, _
                    ByVal Copies As Integer, _
                    ByVal Submitted As Date, _
                    ByVal PaperType As String, _
                    ByVal Landscape As Boolean, _
                    ByVal Colour As Boolean, _
                    ByVal PaperSource As String, _
                    ByVal PrinterResolution As String, _
                    ByVal Paused As Boolean, _
                    ByVal Deleted As Boolean, _
                    ByVal Deleting As Boolean, _
                    ByVal Printed As Boolean, _
                    ByVal Printing As Boolean, _
                    ByVal InError As Boolean, _
                    ByVal Offline As Boolean, _
                    ByVal PaperOut As Boolean, _
                    ByVal UserInterventionRequired As Boolean, _
                    ByVal DataType As String, _
                    ByVal PaperWidth As Integer, _
                    ByVal PaperHeight As Integer, _
                    ByVal PrinterResolutionX As Integer, _
                    ByVal PrinterResolutionY As Integer, _
                    ByVal NotifyUserName As String, _
                    ByVal PrintProcessorName As String, _
                    ByVal DriverName As String, _
                    ByVal Parameters As String, _
                    ByVal QueuedTime As Integer, _
                    ByVal JobSize As Integer, _
                    ByVal JobId As Integer)

        ' This timestamp pairs with the verbose line from AsynchJobAddComplete, so the two lines
        ' bracket the time the database call took.
        If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobAdded at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Dim X As JobAddedEvent
        ' Each event gets its own delegate and its own pool work item, so several events can be
        ' written at once. Two events for the same job can therefore reach the database in a
        ' different order from the one they arrived in.
        X = New JobAddedEvent(AddressOf AsynchJobAdded)

        ' BeginInvoke runs AsynchJobAdded on a thread-pool thread and returns at once, so the
        ' caller is not held up by the database. The arguments are positional and must keep
        ' the delegate's order. The last two are the completion callback and the delegate
        ' itself, with which the callback ends the call.
        X.BeginInvoke(PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, PaperType, Landscape, Colour, PaperSource, PrinterResolution, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut, UserInterventionRequired, DataType, PaperWidth, PaperHeight, PrinterResolutionX, PrinterResolutionY, NotifyUserName, PrintProcessorName, DriverName, Parameters, QueuedTime, JobSize, JobId, AddressOf AsynchJobAddComplete, X)
    End Sub
    ''' <summary>
    ''' This has the same parameter list as JobSetEvent and JobWrittenEvent. AsynchJobDeleteComplete
    ''' casts its state back to this type, so the delegate OnJobDeleted passes as state must be one
    ''' of these.
    ''' </summary>
    Public Delegate Sub JobDeletedEvent( _
        ByVal PrinterName As String, _
        ByVal Username As String, _
        ByVal Document As String, _
        ByVal Machinename As String, _
        ByVal Pages As Integer, _
        ByVal Copies As Integer, _
        ByVal Submitted As Date, _
        ByVal Status As String, _
        ByVal PagesPrinted As Integer, _
        ByVal Paused As Boolean, _
        ByVal Deleted As Boolean, _
        ByVal Deleting As Boolean, _
        ByVal Printed As Boolean, _
        ByVal Printing As Boolean, _
        ByVal InError As Boolean, _
        ByVal Offline As Boolean, _
        ByVal PaperOut As Boolean, _
        ByVal UserInterventionRequired As Boolean, _
        ByVal QueuedTime As Integer, _
        ByVal JobSize As Integer, _
        ByVal JobId As Integer)
    ''' <summary>
    ''' Same pattern as OnJobAdded, but with the shorter field set shared by the delete, set and
    ''' written events: Status and PagesPrinted take the place of the paper, resolution and driver
    ''' details.
    ''' </summary>
    Public Overrides Sub OnJobDeleted( _
         ByVal PrinterName As String, _
         ByVal Username As String, _
         ByVal Document As String, _
         ByVal Machinename As String, _
         ByVal Pages As Integer, _
         ByVal Copies As Integer, _
         ByVal Submitted As Date, _
         ByVal Status As String, _
         ByVal PagesPrinted As Integer, _
         ByVal Paused As Boolean, _
         ByVal Deleted As Boolean, _
         ByVal Deleting As Boolean, _
         ByVal Printed As Boolean, _
         ByVal Printing As Boolean, _
         ByVal InError As Boolean, _
         ByVal Offline As Boolean, _
         ByVal PaperOut As Boolean, _
         ByVal UserInterventionRequired As Boolean, _
         ByVal QueuedTime As Integer, _
         ByVal JobSize As Integer, _
         ByVal JobId As Integer)

        If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobDeleted at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Dim X As JobDeletedEvent
        X = New JobDeletedEvent(AddressOf AsynchJobDeleted)

        ' The arguments are positional. Swapping two Integer or two Boolean arguments here still
        ' compiles, but the values then reach the database under each other's parameter names.
        X.BeginInvoke(PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status, PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut, UserInterventionRequired, QueuedTime, JobSize, JobId, AddressOf AsynchJobDeleteComplete, X)
    End Sub
    Public Delegate Sub JobSetEvent( _
        ByVal PrinterName As String, _
        ByVal Username As String, _
        ByVal Document As String, _
        ByVal Machinename As String, _
        ByVal Pages As Integer, _
        ByVal Copies As Integer, _
        ByVal Submitted As Date, _
        ByVal Status As String, _
        ByVal PagesPrinted As Integer, _
        ByVal Paused As Boolean, _
        ByVal Deleted As Boolean, _
        ByVal Deleting As Boolean, _
        ByVal Printed As Boolean, _
        ByVal Printing As Boolean, _
        ByVal InError As Boolean, _
        ByVal Offline As Boolean, _
        ByVal PaperOut As Boolean, _
        ByVal UserInterventionRequired As Boolean, _
        ByVal QueuedTime As Integer, _
        ByVal JobSize As Integer, _
        ByVal JobId As Integer)
    ''' <summary>
    ''' Same pattern as OnJobDeleted, routed to AsynchJobSet and the OnJobSet procedure, with
    ''' AsynchJobSetComplete ending the call.
    ''' </summary>
    Public Overrides Sub OnJobSet( _
         ByVal PrinterName As String, _
         ByVal Username As String, _
         ByVal Document As String, _
         ByVal Machinename As String, _
         ByVal Pages As Integer, _
         ByVal Copies As Integer, _
         ByVal Submitted As Date, _
         ByVal Status As String, _
         ByVal PagesPrinted As Integer, _
         ByVal Paused As Boolean, _
         ByVal Deleted As Boolean, _
         ByVal Deleting As Boolean, _
         ByVal Printed As Boolean, _
         ByVal Printing As Boolean, _
         ByVal InError As Boolean, _
         ByVal Offline As Boolean, _
         ByVal PaperOut As Boolean, _
         ByVal UserInterventionRequired As Boolean, _
         ByVal QueuedTime As Integer, _
         ByVal JobSize As Integer, _
         ByVal JobId As Integer)

        If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobSet at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Dim X As JobSetEvent
        X = New JobSetEvent(AddressOf AsynchJobSet)
        ' The delegate passed last must be this JobSetEvent instance, because AsynchJobSetComplete
        ' casts the state to that type before calling EndInvoke.
        X.BeginInvoke(PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status, PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut, UserInterventionRequired, QueuedTime, JobSize, JobId, AddressOf AsynchJobSetComplete, X)
    End Sub
    Public Delegate Sub JobWrittenEvent( _
        ByVal PrinterName As String, _
        ByVal Username As String, _
        ByVal Document As String, _
        ByVal Machinename As String, _
        ByVal Pages As Integer, _
        ByVal Copies As Integer, _
        ByVal Submitted As Date, _
        ByVal Status As String, _
        ByVal PagesPrinted As Integer, _
        ByVal Paused As Boolean, _
        ByVal Deleted As Boolean, _
        ByVal Deleting As Boolean, _
        ByVal Printed As Boolean, _
        ByVal Printing As Boolean, _
        ByVal InError As Boolean, _
        ByVal Offline As Boolean, _
        ByVal PaperOut As Boolean, _
        ByVal UserInterventionRequired As Boolean, _
        ByVal QueuedTime As Integer, _
        ByVal JobSize As Integer, _
        ByVal JobId As Integer)
    ''' <summary>
    ''' Same pattern as OnJobDeleted, routed to AsynchJobWritten and the OnJobWritten procedure,
    ''' with AsynchJobWrittenComplete ending the call.
    ''' </summary>
    Public Overrides Sub OnJobWritten( _
         ByVal PrinterName As String, _
         ByVal Username As String, _
         ByVal Document As String, _
         ByVal Machinename As String, _
         ByVal Pages As Integer, _
         ByVal Copies As Integer, _
         ByVal Submitted As Date, _
         ByVal Status As String, _
         ByVal PagesPrinted As Integer, _
         ByVal Paused As Boolean, _
         ByVal Deleted As Boolean, _
         ByVal Deleting As Boolean, _
         ByVal Printed As Boolean, _
         ByVal Printing As Boolean, _
         ByVal InError As Boolean, _
         ByVal Offline As Boolean, _
         ByVal PaperOut As Boolean, _
         ByVal UserInterventionRequired As Boolean, _
         ByVal QueuedTime As Integer, _
         ByVal JobSize As Integer, _
         ByVal JobId As Integer)

        If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobWritten at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Dim X As JobWrittenEvent
        X = New JobWrittenEvent(AddressOf AsynchJobWritten)
        ' As in the other handlers, this returns at once, and the timestamp above pairs with the
        ' completion trace in AsynchJobWrittenComplete.
        X.BeginInvoke(PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status, PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut, UserInterventionRequired, QueuedTime, JobSize, JobId, AddressOf AsynchJobWrittenComplete, X)
    End Sub
#End Region


    ''' <summary>
    ''' This only writes a trace line. Work queued by the handlers above is not tracked, so calls
    ''' already started keep running on their pool threads after this returns.
    ''' </summary>
    Public Overrides Sub OnStopService()
        If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnStopService", Me.GetType.ToString)
    End Sub

    ''' <summary>
    ''' Worker for added jobs, run on a pool thread through the delegate created in OnJobAdded. It
    ''' sends every job field to the OnJobAdded procedure in one call and returns nothing. A
    ''' SqlException from ExecuteNonQuery is traced and swallowed here. Any other exception,
    ''' including one from Open, leaves the method and is rethrown by EndInvoke in
    ''' AsynchJobAddComplete.
    ''' </summary>
    Protected Sub AsynchJobAdded( _
                        ByVal PrinterName As String, _
                        ByVal Username As String, _
                        ByVal Document As String, _
                        ByVal Machinename As String, _
                        ByVal Pages As Integer, _
                        ByVal Copies As Integer, _
                        ByVal Submitted As Date, _
                        ByVal PaperType As String, _
                        ByVal Landscape As Boolean, _
                        ByVal Colour As Boolean, _
                        ByVal PaperSource As String, _
                        ByVal PrinterResolution As String, _
                        ByVal Paused As Boolean, _
                        ByVal Deleted As Boolean, _
                        ByVal Deleting As Boolean, _
                        ByVal Printed As Boolean, _
                        ByVal Printing As Boolean, _
                        ByVal InError As Boolean, _
                        ByVal Offline As Boolean, _
                        ByVal PaperOut As Boolean, _
                        ByVal UserInterventionRequired As Boolean, _
                        ByVal DataType As String, _
                        ByVal PaperWidth As Integer, _
                        ByVal PaperHeight As Integer, _
                        ByVal PrinterResolutionX As Integer, _
                        ByVal PrinterResolutionY As Integer, _
                        ByVal NotifyUserName As String, _
                        ByVal PrintProcessorName As String, _
                        ByVal DriverName As String, _
                        ByVal Parameters As String, _
                        ByVal QueuedTime As Integer, _
                        ByVal JobSize As Integer, _
                        ByVal JobId As Integer)
        ' A new connection per call means concurrent workers never share one. With SqlClient's
        ' default connection pooling, Open and Close mostly take and return a pooled connection
        ' rather than connecting to the server anew.
        Dim scnSQL As New SqlClient.SqlConnection(_ConnectionString)

        ' A freshly built connection is always Closed, so Open always runs. Open sits outside the
        ' Try below, so if it throws, the Finally is never reached and the exception leaves the
        ' worker.
        If scnSQL.State = ConnectionState.Closed Then
            scnSQL.Open()
        End If
        ' With CommandType.StoredProcedure set below, the parameters are sent by name. The order
        ' they are added in therefore does not need to match the procedure's declaration.
        Dim cmdSQL As New SqlClient.SqlCommand(JobAddedStoredProcName, scnSQL)
        With cmdSQL
            .CommandType = CommandType.StoredProcedure
            ' An explicit VarChar with a size sends non-Unicode text and cuts longer values to the
            ' constant's length. For example, a 300-character document name arrives as its first
            ' 255 characters.
            .Parameters.Add("@PrinterName", SqlDbType.VarChar, FIELDSIZE_PRINTERNAME).Value = PrinterName
            .Parameters.Add("@Username", SqlDbType.VarChar, FIELDSIZE_USERNAME).Value = Username
            .Parameters.Add("@Document", SqlDbType.VarChar, FIELDSIZE_DOCUMENTNAME).Value = Document
            .Parameters.Add("@Machinename", SqlDbType.VarChar, FIELDSIZE_MACHINENAME).Value = Machinename
            ' Pages, Copies and Submitted are typed explicitly. A Date outside the range of SQL
            ' DateTime, such as Date.MinValue, raises an overflow that the SqlException handler
            ' below does not catch, so it reaches the completion callback.
            .Parameters.Add("@Pages", SqlDbType.Int).Value = Pages
            .Parameters.Add("@Copies", SqlDbType.Int).Value = Copies
            .Parameters.Add("@Submitted", SqlDbType.DateTime).Value = Submitted
            ' With no size given, SqlClient sizes this parameter from the value it holds. A
            ' parameter whose value is Nothing is not sent at all, so the procedure then uses its
            ' own default for that parameter or fails if it has none; this holds for every string
            ' argument in these workers.
            .Parameters.Add("@PaperType", SqlDbType.VarChar).Value = PaperType
            ' @JobId comes early here, last in the delete and set workers, and second in the
            ' written worker. Because binding is by name, none of these positions affects the
            ' call.
            .Parameters.Add("@JobId", SqlDbType.Int).Value = JobId
            ' The Booleans go as Bit, so True arrives as 1 and False as 0.
            .Parameters.Add("@Landscape", SqlDbType.Bit).Value = Landscape
            .Parameters.Add("@Colour", SqlDbType.Bit).Value = Colour
            ' These two sizes are fixed literals rather than constants: paper source text over 120
            ' characters and resolution text over 100 are cut to those lengths.
            .Parameters.Add("@PaperSource", SqlDbType.VarChar, 120).Value = PaperSource
            .Parameters.Add("@PrinterResolution", SqlDbType.VarChar, 100).Value = PrinterResolution
            .Parameters.Add("@Paused", SqlDbType.Bit).Value = Paused
            .Parameters.Add("@Deleted", SqlDbType.Bit).Value = Deleted
            .Parameters.Add("@Deleting", SqlDbType.Bit).Value = Deleting
            .Parameters.Add("@Printed", SqlDbType.Bit).Value = Printed
            .Parameters.Add("@Printing", SqlDbType.Bit).Value = Printing
            .Parameters.Add("@InError", SqlDbType.Bit).Value = InError
            .Parameters.Add("@Offline", SqlDbType.Bit).Value = Offline
            .Parameters.Add("@PaperOut", SqlDbType.Bit).Value = PaperOut
            ' From here on AddWithValue infers the SQL type from the .NET value: Boolean becomes
            ' Bit, Integer becomes Int, and String becomes NVarChar sized to the text. These
            ' strings are therefore sent as Unicode with no length cut on this side, unlike the
            ' VarChar parameters above.
            .Parameters.AddWithValue("@UserInterventionRequired", UserInterventionRequired)
            .Parameters.AddWithValue("@DataType", DataType)
            .Parameters.AddWithValue("@PaperWidth", PaperWidth)
            .Parameters.AddWithValue("@PaperHeight", PaperHeight)
            .Parameters.AddWithValue("@PrinterResolutionX", PrinterResolutionX)
            .Parameters.AddWithValue("@PrinterResolutionY", PrinterResolutionY)
            .Parameters.AddWithValue("@NotifyUserName", NotifyUserName)
            .Parameters.AddWithValue("@PrintProcessorName", PrintProcessorName)
            .Parameters.AddWithValue("@DriverName", DriverName)
            ' @Parameters is the procedure parameter named after the job field. It has nothing to
            ' do with the command's Parameters collection it is being added to.
            .Parameters.AddWithValue("@Parameters", Parameters)
            .Parameters.AddWithValue("@QueuedTime", QueuedTime)
            .Parameters.AddWithValue("@JobSize", JobSize)

            ' Only the execute is guarded, and the row count it returns is ignored. The worker
            ' therefore reports success only through the completion trace.
            Try
                .ExecuteNonQuery()
            Catch e As SqlClient.SqlException
                ' The top-level message is always traced, whatever the trace level. The per-error
                ' lines and the parameter dump below depend on the warning and verbose switches.
                Trace.WriteLine(e.Message)
                If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                    Dim se As SqlClient.SqlError
                    ' A single SqlException can carry several errors, and each one is traced with
                    ' its procedure name as the category.
                    For Each se In e.Errors
                        Trace.WriteLine(se.Message, se.Procedure.ToString)
                    Next
                End If
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Dim p As SqlClient.SqlParameter
                    ' Dumps every parameter as name, value and size to show what was sent.
                    ' Convert.ToString turns a Nothing value into an empty string, so a missing
                    ' user name shows as @Username=(255).
                    For Each p In .Parameters
                        Trace.WriteLine(p.ParameterName & "=" & Convert.ToString(p.Value) & "(" & p.Size & ")")
                    Next
                End If
            Finally
                ' Runs after a successful execute and after any exception from ExecuteNonQuery,
                ' caught or not, so the connection is released on every path once it has been
                ' opened.
                scnSQL.Close()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Worker for deleted jobs, run on a pool thread from OnJobDeleted. It follows the same open,
    ''' execute, trace and close steps as AsynchJobAdded, with the shorter field set and the
    ''' OnJobDeleted procedure. Its exceptions other than SqlException, and any failure in Open,
    ''' reach AsynchJobDeleteComplete.
    ''' </summary>
    Protected Sub AsynchJobDeleted( _
                    ByVal PrinterName As String, _
                    ByVal Username As String, _
                    ByVal Document As String, _
                    ByVal Machinename As String, _
                    ByVal Pages As Integer, _
                    ByVal Copies As Integer, _
                    ByVal Submitted As Date, _
                    ByVal Status As String, _
                    ByVal PagesPrinted As Integer, _
                    ByVal Paused As Boolean, _
                    ByVal Deleted As Boolean, _
                    ByVal Deleting As Boolean, _
                    ByVal Printed As Boolean, _
                    ByVal Printing As Boolean, _
                    ByVal InError As Boolean, _
                    ByVal Offline As Boolean, _
                    ByVal PaperOut As Boolean, _
                    ByVal UserInterventionRequired As Boolean, _
                    ByVal QueuedTime As Integer, _
                    ByVal JobSize As Integer, _
                    ByVal JobId As Integer)
        Dim scnSQL As New SqlClient.SqlConnection(_ConnectionString)

        If scnSQL.State = ConnectionState.Closed Then
            ' As in AsynchJobAdded, this Open is outside the Try, so a connection failure skips
            ' the Finally and is traced by the completion callback instead.
            scnSQL.Open()
        End If
        Dim cmdSQL As New SqlClient.SqlCommand(JobDeletedStoredProcName, scnSQL)
        With cmdSQL
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@PrinterName", SqlDbType.VarChar, FIELDSIZE_PRINTERNAME).Value = PrinterName
            .Parameters.Add("@Username", SqlDbType.VarChar, FIELDSIZE_USERNAME).Value = Username
            .Parameters.Add("@Document", SqlDbType.VarChar, FIELDSIZE_DOCUMENTNAME).Value = Document
            .Parameters.Add("@Machinename", SqlDbType.VarChar, FIELDSIZE_MACHINENAME).Value = Machinename
            .Parameters.Add("@Pages", SqlDbType.Int).Value = Pages
            .Parameters.Add("@Copies", SqlDbType.Int).Value = Copies
            ' Only the four text fields, Pages, Copies and Submitted are typed explicitly here.
            ' Everything from Status on relies on AddWithValue, so Status goes as NVarChar with no
            ' length cut.
            .Parameters.Add("@Submitted", SqlDbType.DateTime).Value = Submitted
            .Parameters.AddWithValue("@Status", Status)
            .Parameters.AddWithValue("@PagesPrinted", PagesPrinted)
            .Parameters.AddWithValue("@Paused", Paused)
            .Parameters.AddWithValue("@Deleted", Deleted)
            .Parameters.AddWithValue("@Deleting", Deleting)
            .Parameters.AddWithValue("@Printed", Printed)
            .Parameters.AddWithValue("@Printing", Printing)
            .Parameters.AddWithValue("@InError", InError)
            .Parameters.AddWithValue("@Offline", Offline)
            .Parameters.AddWithValue("@PaperOut", PaperOut)
            .Parameters.AddWithValue("@UserInterventionRequired", UserInterventionRequired)
            .Parameters.AddWithValue("@QueuedTime", QueuedTime)
            .Parameters.AddWithValue("@JobSize", JobSize)
            ' JobId is added last; binding by name matches it to @JobId wherever the procedure
            ' declares it.
            .Parameters.AddWithValue("@JobId", JobId)
            Try
                .ExecuteNonQuery()
            Catch e As SqlClient.SqlException
                ' The handling is the same as in AsynchJobAdded: the message is always traced, the
                ' individual errors under TraceWarning, and the parameter dump under TraceVerbose.
                Trace.WriteLine(e.Message)
                If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                    Dim se As SqlClient.SqlError
                    For Each se In e.Errors
                        Trace.WriteLine(se.Message, se.Procedure.ToString)
                    Next
                End If
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Dim p As SqlClient.SqlParameter
                    For Each p In .Parameters
                        Trace.WriteLine(p.ParameterName & "=" & Convert.ToString(p.Value) & "(" & p.Size & ")")
                    Next
                End If
            Finally
                ' As in AsynchJobAdded, Close runs whether or not ExecuteNonQuery throws.
                scnSQL.Close()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Worker for changed jobs, started from OnJobSet. It differs from AsynchJobDeleted only in the
    ''' procedure it calls and in sending Pages, Copies and Submitted through AddWithValue.
    ''' </summary>
    Protected Sub AsynchJobSet( _
        ByVal PrinterName As String, _
        ByVal Username As String, _
        ByVal Document As String, _
        ByVal Machinename As String, _
        ByVal Pages As Integer, _
        ByVal Copies As Integer, _
        ByVal Submitted As Date, _
        ByVal Status As String, _
        ByVal PagesPrinted As Integer, _
        ByVal Paused As Boolean, _
        ByVal Deleted As Boolean, _
        ByVal Deleting As Boolean, _
        ByVal Printed As Boolean, _
        ByVal Printing As Boolean, _
        ByVal InError As Boolean, _
        ByVal Offline As Boolean, _
        ByVal PaperOut As Boolean, _
        ByVal UserInterventionRequired As Boolean, _
        ByVal QueuedTime As Integer, _
        ByVal JobSize As Integer, _
        ByVal JobId As Integer)
        Dim scnSQL As New SqlClient.SqlConnection(_ConnectionString)
        ' The new connection is always Closed here, so Open runs every time, and any failure in it
        ' escapes to AsynchJobSetComplete.
        If scnSQL.State = ConnectionState.Closed Then
            scnSQL.Open()
        End If
        Dim cmdSQL As New SqlClient.SqlCommand(JobSetStoredProcName, scnSQL)
        With cmdSQL
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@PrinterName", SqlDbType.VarChar, FIELDSIZE_PRINTERNAME).Value = PrinterName
            .Parameters.Add("@Username", SqlDbType.VarChar, FIELDSIZE_USERNAME).Value = Username
            .Parameters.Add("@Document", SqlDbType.VarChar, FIELDSIZE_DOCUMENTNAME).Value = Document
            .Parameters.Add("@Machinename", SqlDbType.VarChar, FIELDSIZE_MACHINENAME).Value = Machinename
            .Parameters.AddWithValue("@Pages", Pages)
            .Parameters.AddWithValue("@Copies", Copies)
            ' Inferred from the Date value as DateTime, so the same range limit applies as for the
            ' explicitly typed Submitted in the other workers.
            .Parameters.AddWithValue("@Submitted", Submitted)
            .Parameters.AddWithValue("@Status", Status)
            .Parameters.AddWithValue("@PagesPrinted", PagesPrinted)
            .Parameters.AddWithValue("@Paused", Paused)
            .Parameters.AddWithValue("@Deleted", Deleted)
            .Parameters.AddWithValue("@Deleting", Deleting)
            .Parameters.AddWithValue("@Printed", Printed)
            .Parameters.AddWithValue("@Printing", Printing)
            .Parameters.AddWithValue("@InError", InError)
            .Parameters.AddWithValue("@Offline", Offline)
            .Parameters.AddWithValue("@PaperOut", PaperOut)
            .Parameters.AddWithValue("@UserInterventionRequired", UserInterventionRequired)
            .Parameters.AddWithValue("@QueuedTime", QueuedTime)
            .Parameters.AddWithValue("@JobSize", JobSize)
            .Parameters.AddWithValue("@JobId", JobId)
            Try
                .ExecuteNonQuery()
            Catch e As SqlClient.SqlException
                ' As above, the message is traced unconditionally, while the detail depends on the
                ' trace switches.
                Trace.WriteLine(e.Message)
                If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                    Dim se As SqlClient.SqlError
                    For Each se In e.Errors
                        Trace.WriteLine(se.Message, se.Procedure.ToString)
                    Next
                End If
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Dim p As SqlClient.SqlParameter
                    For Each p In .Parameters
                        Trace.WriteLine(p.ParameterName & "=" & Convert.ToString(p.Value) & "(" & p.Size & ")")
                    Next
                End If
            Finally
                ' As in AsynchJobAdded, Close runs whether or not ExecuteNonQuery throws.
                scnSQL.Close()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Worker for the written event, started from OnJobWritten. It uses the same steps and field
    ''' set as AsynchJobSet and sends them to the OnJobWritten procedure.
    ''' </summary>
    Protected Sub AsynchJobWritten( _
        ByVal PrinterName As String, _
        ByVal Username As String, _
        ByVal Document As String, _
        ByVal Machinename As String, _
        ByVal Pages As Integer, _
        ByVal Copies As Integer, _
        ByVal Submitted As Date, _
        ByVal Status As String, _
        ByVal PagesPrinted As Integer, _
        ByVal Paused As Boolean, _
        ByVal Deleted As Boolean, _
        ByVal Deleting As Boolean, _
        ByVal Printed As Boolean, _
        ByVal Printing As Boolean, _
        ByVal InError As Boolean, _
        ByVal Offline As Boolean, _
        ByVal PaperOut As Boolean, _
        ByVal UserInterventionRequired As Boolean, _
        ByVal QueuedTime As Integer, _
        ByVal JobSize As Integer, _
        ByVal JobId As Integer)
        Dim scnSQL As New SqlClient.SqlConnection(_ConnectionString)
        If scnSQL.State = ConnectionState.Closed Then
            scnSQL.Open()
        End If
        Dim cmdSQL As New SqlClient.SqlCommand(JobWrittenStoredProcName, scnSQL)
        With cmdSQL
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@PrinterName", SqlDbType.VarChar, FIELDSIZE_PRINTERNAME).Value = PrinterName
            ' @JobId is added second here; named binding means this position has no effect on the
            ' call.
            .Parameters.AddWithValue("@JobId", JobId)
            .Parameters.Add("@Username", SqlDbType.VarChar, FIELDSIZE_USERNAME).Value = Username
            .Parameters.Add("@Document", SqlDbType.VarChar, FIELDSIZE_DOCUMENTNAME).Value = Document
            .Parameters.Add("@Machinename", SqlDbType.VarChar, FIELDSIZE_MACHINENAME).Value = Machinename
            .Parameters.AddWithValue("@Pages", Pages)
            .Parameters.AddWithValue("@Copies", Copies)
            .Parameters.AddWithValue("@Submitted", Submitted)
            .Parameters.AddWithValue("@Status", Status)
            .Parameters.AddWithValue("@PagesPrinted", PagesPrinted)
            .Parameters.AddWithValue("@Paused", Paused)
            .Parameters.AddWithValue("@Deleted", Deleted)
            .Parameters.AddWithValue("@Deleting", Deleting)
            .Parameters.AddWithValue("@Printed", Printed)
            .Parameters.AddWithValue("@Printing", Printing)
            .Parameters.AddWithValue("@InError", InError)
            .Parameters.AddWithValue("@Offline", Offline)
            .Parameters.AddWithValue("@PaperOut", PaperOut)
            .Parameters.AddWithValue("@UserInterventionRequired", UserInterventionRequired)
            .Parameters.AddWithValue("@QueuedTime", QueuedTime)
            .Parameters.AddWithValue("@JobSize", JobSize)
            Try
                .ExecuteNonQuery()
            Catch e As SqlClient.SqlException
                ' The SqlException is swallowed after tracing, so AsynchJobWrittenComplete still
                ' logs the call as completed.
                Trace.WriteLine(e.Message)
                If PrinterMonitoringService.ApplicationTracing.TraceWarning Then
                    Dim se As SqlClient.SqlError
                    For Each se In e.Errors
                        Trace.WriteLine(se.Message, se.Procedure.ToString)
                    Next
                End If
                If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then
                    Dim p As SqlClient.SqlParameter
                    For Each p In .Parameters
                        Trace.WriteLine(p.ParameterName & "=" & Convert.ToString(p.Value) & "(" & p.Size & ")")
                    Next
                End If
            Finally
                ' As in AsynchJobAdded, Close runs whether or not ExecuteNonQuery throws.
                scnSQL.Close()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' This runs on a pool thread when AsynchJobAdded ends. It ends the call and traces its
    ''' exception, if it threw, or its completion, whose timestamp marks the end of the call.
    ''' </summary>
    Protected Sub AsynchJobAddComplete(ByVal ar As IAsyncResult)
        ' SqlExceptions from ExecuteNonQuery were already handled in the worker. The exceptions
        ' that reach this catch are therefore failures such as Open or parameter conversion, which
        ' EndInvoke rethrows here.
        Try
            ' If the state is not a JobAddedEvent the cast throws, and the same catch traces that
            ' too.
            CType(ar.AsyncState, JobAddedEvent).EndInvoke(ar)
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobAdd completed at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Catch e As Exception
            ' Only the message is traced, without a category, and the exception stops here, so no
            ' failure ever reaches the code that raised OnJobAdded.
            Trace.WriteLine(e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This runs when AsynchJobDeleted ends, and ends the call as above.
    ''' </summary>
    Protected Sub AsynchJobDeleteComplete(ByVal ar As IAsyncResult)
        Try
            ' The cast is to JobDeletedEvent, matching the delegate OnJobDeleted passed as state.
            ' Using another delegate type there would make this cast throw.
            CType(ar.AsyncState, JobDeletedEvent).EndInvoke(ar)
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobDelete completed at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Catch e As Exception
            ' The message is traced and the exception is dropped, so a failed delete call ends
            ' here.
            Trace.WriteLine(e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This runs when AsynchJobWritten ends, and ends the call as above.
    ''' </summary>
    Protected Sub AsynchJobWrittenComplete(ByVal ar As IAsyncResult)
        Try
            ' The cast is to JobWrittenEvent, the delegate passed as state by OnJobWritten.
            CType(ar.AsyncState, JobWrittenEvent).EndInvoke(ar)
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobWritten completed at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Catch e As Exception
            ' Only the message is kept; the exception goes no further.
            Trace.WriteLine(e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This runs when AsynchJobSet ends, and ends the call as above.
    ''' </summary>
    Protected Sub AsynchJobSetComplete(ByVal ar As IAsyncResult)
        Try
            ' The cast is to JobSetEvent, the delegate passed as state by OnJobSet. The completion
            ' line is written only when EndInvoke returns without an exception.
            CType(ar.AsyncState, JobSetEvent).EndInvoke(ar)
            If PrinterMonitoringService.ApplicationTracing.TraceVerbose Then Trace.WriteLine("OnJobSet completed at " & Date.Now.TimeOfDay.ToString, Me.GetType.ToString)
        Catch e As Exception
            ' Only the message is kept, and the exception stops here.
            Trace.WriteLine(e.Message)
        End Try
    End Sub


End Class
