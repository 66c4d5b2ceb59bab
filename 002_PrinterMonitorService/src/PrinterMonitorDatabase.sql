-- The printer monitor's database for PostgreSQL: one row per printer and one per print job, kept
-- by the procedures that PrinterMonitorDatabaseListener and PrintJobMonitorDatabaseListener call.
-- Each procedure inserts its row, or updates the columns it carries when the row exists.
-- Parameters default to NULL, since SqlClient leaves out a parameter whose value is Nothing.

CREATE TABLE IF NOT EXISTS Printers (
    PrinterName text NOT NULL, Location text, Comment text, JobCount integer, IsReady boolean,
    IsDoorOpen boolean, IsInError boolean, IsInitialising boolean, IsAwaitingManualFeed boolean,
    IsOutOfToner boolean, IsUnavailable boolean, IsOffline boolean, IsOutOfMemory boolean,
    IsOutputBinFull boolean, IsPaperJammed boolean, IsOutOfPaper boolean, IsPaused boolean,
    IsDeletingJob boolean, IsInPowerSave boolean, IsPrinting boolean,
    IsWaitingOnUserIntervention boolean, IsWarmingUp boolean, ServerName text NOT NULL,
    ShareName text, PortName text, DriverName text, SeperatorFilename text, PrintProcessor text,
    DefaultDataType text, Parameters text, PRIMARY KEY (ServerName, PrinterName)
);

CREATE TABLE IF NOT EXISTS PrintJobs (
    PrinterName text NOT NULL, Username text, Document text, Machinename text, Pages integer,
    Copies integer, Submitted timestamp, PaperType text, Landscape boolean, Colour boolean,
    PaperSource text, PrinterResolution text, Paused boolean, Deleted boolean, Deleting boolean,
    Printed boolean, Printing boolean, InError boolean, Offline boolean, PaperOut boolean,
    UserInterventionRequired boolean, DataType text, PaperWidth integer, PaperHeight integer,
    PrinterResolutionX integer, PrinterResolutionY integer, NotifyUserName text,
    PrintProcessorName text, DriverName text, Parameters text, QueuedTime integer, JobSize integer,
    JobId integer NOT NULL, Status text, PagesPrinted integer, PRIMARY KEY (PrinterName, JobId)
);

CREATE OR REPLACE PROCEDURE OnPrinterInformationChanged(
    PrinterName text = NULL, Location text = NULL, Comment text = NULL, JobCount integer = NULL,
    IsReady boolean = NULL, IsDoorOpen boolean = NULL, IsInError boolean = NULL,
    IsInitialising boolean = NULL, IsAwaitingManualFeed boolean = NULL, IsOutOfToner boolean = NULL,
    IsUnavailable boolean = NULL, IsOffline boolean = NULL, IsOutOfMemory boolean = NULL,
    IsOutputBinFull boolean = NULL, IsPaperJammed boolean = NULL, IsOutOfPaper boolean = NULL,
    IsPaused boolean = NULL, IsDeletingJob boolean = NULL, IsInPowerSave boolean = NULL,
    IsPrinting boolean = NULL, IsWaitingOnUserIntervention boolean = NULL,
    IsWarmingUp boolean = NULL, ServerName text = NULL, ShareName text = NULL, PortName text = NULL,
    DriverName text = NULL, SeperatorFilename text = NULL, PrintProcessor text = NULL,
    DefaultDataType text = NULL, Parameters text = NULL)
LANGUAGE sql AS $$
    INSERT INTO Printers (
        PrinterName, Location, Comment, JobCount, IsReady, IsDoorOpen, IsInError, IsInitialising,
        IsAwaitingManualFeed, IsOutOfToner, IsUnavailable, IsOffline, IsOutOfMemory,
        IsOutputBinFull, IsPaperJammed, IsOutOfPaper, IsPaused, IsDeletingJob, IsInPowerSave,
        IsPrinting, IsWaitingOnUserIntervention, IsWarmingUp, ServerName, ShareName, PortName,
        DriverName, SeperatorFilename, PrintProcessor, DefaultDataType, Parameters)
    VALUES (
        PrinterName, Location, Comment, JobCount, IsReady, IsDoorOpen, IsInError, IsInitialising,
        IsAwaitingManualFeed, IsOutOfToner, IsUnavailable, IsOffline, IsOutOfMemory,
        IsOutputBinFull, IsPaperJammed, IsOutOfPaper, IsPaused, IsDeletingJob, IsInPowerSave,
        IsPrinting, IsWaitingOnUserIntervention, IsWarmingUp, ServerName, ShareName, PortName,
        DriverName, SeperatorFilename, PrintProcessor, DefaultDataType, Parameters)
    ON CONFLICT (ServerName, PrinterName) DO UPDATE SET
        Location = EXCLUDED.Location, Comment = EXCLUDED.Comment, JobCount = EXCLUDED.JobCount,
        IsReady = EXCLUDED.IsReady, IsDoorOpen = EXCLUDED.IsDoorOpen,
        IsInError = EXCLUDED.IsInError, IsInitialising = EXCLUDED.IsInitialising,
        IsAwaitingManualFeed = EXCLUDED.IsAwaitingManualFeed, IsOutOfToner = EXCLUDED.IsOutOfToner,
        IsUnavailable = EXCLUDED.IsUnavailable, IsOffline = EXCLUDED.IsOffline,
        IsOutOfMemory = EXCLUDED.IsOutOfMemory, IsOutputBinFull = EXCLUDED.IsOutputBinFull,
        IsPaperJammed = EXCLUDED.IsPaperJammed, IsOutOfPaper = EXCLUDED.IsOutOfPaper,
        IsPaused = EXCLUDED.IsPaused, IsDeletingJob = EXCLUDED.IsDeletingJob,
        IsInPowerSave = EXCLUDED.IsInPowerSave, IsPrinting = EXCLUDED.IsPrinting,
        IsWaitingOnUserIntervention = EXCLUDED.IsWaitingOnUserIntervention,
        IsWarmingUp = EXCLUDED.IsWarmingUp, ShareName = EXCLUDED.ShareName,
        PortName = EXCLUDED.PortName, DriverName = EXCLUDED.DriverName,
        SeperatorFilename = EXCLUDED.SeperatorFilename, PrintProcessor = EXCLUDED.PrintProcessor,
        DefaultDataType = EXCLUDED.DefaultDataType, Parameters = EXCLUDED.Parameters;
$$;

CREATE OR REPLACE PROCEDURE OnJobAdded(
    PrinterName text = NULL, Username text = NULL, Document text = NULL, Machinename text = NULL,
    Pages integer = NULL, Copies integer = NULL, Submitted timestamp = NULL, PaperType text = NULL,
    Landscape boolean = NULL, Colour boolean = NULL, PaperSource text = NULL,
    PrinterResolution text = NULL, Paused boolean = NULL, Deleted boolean = NULL,
    Deleting boolean = NULL, Printed boolean = NULL, Printing boolean = NULL,
    InError boolean = NULL, Offline boolean = NULL, PaperOut boolean = NULL,
    UserInterventionRequired boolean = NULL, DataType text = NULL, PaperWidth integer = NULL,
    PaperHeight integer = NULL, PrinterResolutionX integer = NULL,
    PrinterResolutionY integer = NULL, NotifyUserName text = NULL, PrintProcessorName text = NULL,
    DriverName text = NULL, Parameters text = NULL, QueuedTime integer = NULL,
    JobSize integer = NULL, JobId integer = NULL)
LANGUAGE sql AS $$
    INSERT INTO PrintJobs (
        PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, PaperType,
        Landscape, Colour, PaperSource, PrinterResolution, Paused, Deleted, Deleting, Printed,
        Printing, InError, Offline, PaperOut, UserInterventionRequired, DataType, PaperWidth,
        PaperHeight, PrinterResolutionX, PrinterResolutionY, NotifyUserName, PrintProcessorName,
        DriverName, Parameters, QueuedTime, JobSize, JobId)
    VALUES (
        PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, PaperType,
        Landscape, Colour, PaperSource, PrinterResolution, Paused, Deleted, Deleting, Printed,
        Printing, InError, Offline, PaperOut, UserInterventionRequired, DataType, PaperWidth,
        PaperHeight, PrinterResolutionX, PrinterResolutionY, NotifyUserName, PrintProcessorName,
        DriverName, Parameters, QueuedTime, JobSize, JobId)
    ON CONFLICT (PrinterName, JobId) DO UPDATE SET
        Username = EXCLUDED.Username, Document = EXCLUDED.Document,
        Machinename = EXCLUDED.Machinename, Pages = EXCLUDED.Pages, Copies = EXCLUDED.Copies,
        Submitted = EXCLUDED.Submitted, PaperType = EXCLUDED.PaperType,
        Landscape = EXCLUDED.Landscape, Colour = EXCLUDED.Colour,
        PaperSource = EXCLUDED.PaperSource, PrinterResolution = EXCLUDED.PrinterResolution,
        Paused = EXCLUDED.Paused, Deleted = EXCLUDED.Deleted, Deleting = EXCLUDED.Deleting,
        Printed = EXCLUDED.Printed, Printing = EXCLUDED.Printing, InError = EXCLUDED.InError,
        Offline = EXCLUDED.Offline, PaperOut = EXCLUDED.PaperOut,
        UserInterventionRequired = EXCLUDED.UserInterventionRequired, DataType = EXCLUDED.DataType,
        PaperWidth = EXCLUDED.PaperWidth, PaperHeight = EXCLUDED.PaperHeight,
        PrinterResolutionX = EXCLUDED.PrinterResolutionX,
        PrinterResolutionY = EXCLUDED.PrinterResolutionY, NotifyUserName = EXCLUDED.NotifyUserName,
        PrintProcessorName = EXCLUDED.PrintProcessorName, DriverName = EXCLUDED.DriverName,
        Parameters = EXCLUDED.Parameters, QueuedTime = EXCLUDED.QueuedTime,
        JobSize = EXCLUDED.JobSize;
$$;

CREATE OR REPLACE PROCEDURE OnJobSet(
    PrinterName text = NULL, Username text = NULL, Document text = NULL, Machinename text = NULL,
    Pages integer = NULL, Copies integer = NULL, Submitted timestamp = NULL, Status text = NULL,
    PagesPrinted integer = NULL, Paused boolean = NULL, Deleted boolean = NULL,
    Deleting boolean = NULL, Printed boolean = NULL, Printing boolean = NULL,
    InError boolean = NULL, Offline boolean = NULL, PaperOut boolean = NULL,
    UserInterventionRequired boolean = NULL, QueuedTime integer = NULL, JobSize integer = NULL,
    JobId integer = NULL)
LANGUAGE sql AS $$
    INSERT INTO PrintJobs (
        PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status,
        PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut,
        UserInterventionRequired, QueuedTime, JobSize, JobId)
    VALUES (
        PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status,
        PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut,
        UserInterventionRequired, QueuedTime, JobSize, JobId)
    ON CONFLICT (PrinterName, JobId) DO UPDATE SET
        Username = EXCLUDED.Username, Document = EXCLUDED.Document,
        Machinename = EXCLUDED.Machinename, Pages = EXCLUDED.Pages, Copies = EXCLUDED.Copies,
        Submitted = EXCLUDED.Submitted, Status = EXCLUDED.Status,
        PagesPrinted = EXCLUDED.PagesPrinted, Paused = EXCLUDED.Paused, Deleted = EXCLUDED.Deleted,
        Deleting = EXCLUDED.Deleting, Printed = EXCLUDED.Printed, Printing = EXCLUDED.Printing,
        InError = EXCLUDED.InError, Offline = EXCLUDED.Offline, PaperOut = EXCLUDED.PaperOut,
        UserInterventionRequired = EXCLUDED.UserInterventionRequired,
        QueuedTime = EXCLUDED.QueuedTime, JobSize = EXCLUDED.JobSize;
$$;

CREATE OR REPLACE PROCEDURE OnJobWritten(
    PrinterName text = NULL, Username text = NULL, Document text = NULL, Machinename text = NULL,
    Pages integer = NULL, Copies integer = NULL, Submitted timestamp = NULL, Status text = NULL,
    PagesPrinted integer = NULL, Paused boolean = NULL, Deleted boolean = NULL,
    Deleting boolean = NULL, Printed boolean = NULL, Printing boolean = NULL,
    InError boolean = NULL, Offline boolean = NULL, PaperOut boolean = NULL,
    UserInterventionRequired boolean = NULL, QueuedTime integer = NULL, JobSize integer = NULL,
    JobId integer = NULL)
LANGUAGE sql AS $$
    -- The same columns as a job that is set.
    CALL OnJobSet(
        PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status,
        PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut,
        UserInterventionRequired, QueuedTime, JobSize, JobId);
$$;

CREATE OR REPLACE PROCEDURE OnJobDeleted(
    PrinterName text = NULL, Username text = NULL, Document text = NULL, Machinename text = NULL,
    Pages integer = NULL, Copies integer = NULL, Submitted timestamp = NULL, Status text = NULL,
    PagesPrinted integer = NULL, Paused boolean = NULL, Deleted boolean = NULL,
    Deleting boolean = NULL, Printed boolean = NULL, Printing boolean = NULL,
    InError boolean = NULL, Offline boolean = NULL, PaperOut boolean = NULL,
    UserInterventionRequired boolean = NULL, QueuedTime integer = NULL, JobSize integer = NULL,
    JobId integer = NULL)
LANGUAGE sql AS $$
    -- The same columns as a job that is set.
    CALL OnJobSet(
        PrinterName, Username, Document, Machinename, Pages, Copies, Submitted, Status,
        PagesPrinted, Paused, Deleted, Deleting, Printed, Printing, InError, Offline, PaperOut,
        UserInterventionRequired, QueuedTime, JobSize, JobId);
$$;
