// Stand-in for the printer-watching library: a printer's values, named after the listener
// parameters they fill. The printer is local, so ServerName is empty; its status is not simulated.
using System;

namespace PrinterQueueWatch
{
    public class PrinterInformation
    {
        public string PrinterName { get; internal set; }
        /// <summary>
        /// Location and Comment are always empty here, whereas the library gives the values set on
        /// the printer.
        /// </summary>
        public string Location { get; } = "";
        public string Comment { get; } = "";
        public int JobCount { get; internal set; }
        public bool IsReady { get; }
        public bool IsDoorOpen { get; }
        public bool IsInError { get; }
        public bool IsInitialising { get; }
        public bool IsAwaitingManualFeed { get; }
        public bool IsOutOfToner { get; }
        public bool IsUnavailable { get; }
        public bool IsOffline { get; }
        public bool IsOutOfMemory { get; }
        public bool IsOutputBinFull { get; }
        public bool IsPaperJammed { get; }
        public bool IsOutOfPaper { get; }
        public bool IsPaused { get; }
        public bool IsDeletingJob { get; }
        public bool IsInPowerSave { get; }
        public bool IsPrinting { get; }
        public bool IsWaitingOnUserIntervention { get; }
        public bool IsWarmingUp { get; }
        public string ServerName { get; } = "";
        public string ShareName { get; } = "";
        public string PortName { get; } = "";
        public string DriverName { get; } = "";
        public string SeperatorFilename { get; } = "";
        public string PrintProcessor { get; } = "";
        public string DefaultDataType { get; } = "";
        public string Parameters { get; } = "";
    }

    public class PrinterEventArgs : EventArgs
    {
        public PrinterEventArgs(PrinterInformation printer) { PrinterInformation = printer; }
        public PrinterInformation PrinterInformation { get; }
    }
}
