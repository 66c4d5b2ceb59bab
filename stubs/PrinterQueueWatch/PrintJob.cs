// Stand-in for the printer-watching library: a job's values, named after the listener parameters
// they fill. Values the folder queue does not give stay plain.
using System;

namespace PrinterQueueWatch
{
    public class PrintJob
    {
        public string PrinterName { get; internal set; }
        /// <summary>
        /// Username and Machinename come from the process running this stub, whereas the library
        /// reports the user and machine that submitted the job.
        /// </summary>
        public string Username { get; } = Environment.UserName;
        public string Document { get; internal set; }
        public string Machinename { get; } = Environment.MachineName;
        public int Pages { get; internal set; }
        public int Copies { get; }
        public DateTime Submitted { get; internal set; }
        public string PaperType { get; } = "";
        public bool Landscape { get; }
        public bool Colour { get; }
        public string PaperSource { get; } = "";
        public string PrinterResolution { get; } = "";
        public string Status { get; } = "";
        public int PagesPrinted { get; }
        public bool Paused { get; }
        public bool Deleted { get; internal set; }
        public bool Deleting { get; }
        public bool Printed { get; }
        public bool Printing { get; }
        public bool InError { get; }
        public bool Offline { get; }
        public bool PaperOut { get; }
        public bool UserInterventionRequired { get; }
        public string DataType { get; } = "RAW";
        public int PaperWidth { get; }
        public int PaperHeight { get; }
        public int PrinterResolutionX { get; }
        public int PrinterResolutionY { get; }
        public string NotifyUserName { get; } = "";
        public string PrintProcessorName { get; } = "";
        public string DriverName { get; } = "";
        public string Parameters { get; } = "";
        public int QueuedTime { get; }
        public int JobSize { get; internal set; }
        public int JobId { get; internal set; }
    }

    public class PrintJobEventArgs : EventArgs
    {
        public PrintJobEventArgs(PrintJob job) { PrintJob = job; }
        public PrintJob PrintJob { get; }
    }
}
