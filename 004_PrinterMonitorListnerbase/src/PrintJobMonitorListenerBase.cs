/*
 * Declares an abstract contract for print-job events that a derived class must fully implement,
 * since nothing here has a body. It has a write-only CommandLine setter, four job callbacks and a
 * stop callback. The added-job callback carries page setup, resolution, driver and processor
 * details. The deleted, set and written callbacks share one shorter list with a status string and
 * pages printed. Every value arrives as a separate positional parameter.
 */
using System;

namespace PrinterMonitorListnerbase
{
    public abstract class PrintJobMonitorListenerBase
    {
        /// <summary>
        /// Set-only, so callers cannot read the value back through this contract; an implementation
        /// that needs it later has to keep it itself.
        /// </summary>
        public abstract string CommandLine { set; }

        /// <summary>
        /// Of the four job callbacks, only this one carries paper size, orientation, colour, data
        /// type, resolution, notify user, processor, driver and parameters, and it has no Status or
        /// PagesPrinted.
        /// </summary>
        public abstract void OnJobAdded(
            string PrinterName, 
            string Username,
            string Document,
            string Machinename,
            int Pages,
            int Copies,
            DateTime Submitted,
            string PaperType,
            bool Landscape,
            bool Colour,
            string PaperSource,
            string PrinterResolution,
            bool Paused,
            bool Deleted,
            bool Deleting,
            bool Printed,
            bool Printing,
            bool InError,
            bool Offline,
            bool PaperOut,
            bool UserInterventionRequired,
            string DataType,
            int PaperWidth,
            int PaperHeight,
            int PrinterResolutionX,
            int PrinterResolutionY,
            string NotifyUserName,
            string PrintProcessorName,
            string DriverName,
            string Parameters,
            int QueuedTime,
            int JobSize,
            int JobId
            );

        /// <summary>
        /// Its parameter list matches OnJobSet and OnJobWritten in names and order, so one
        /// implementation can pass all three to a shared handler.
        /// </summary>
        public abstract void OnJobDeleted(
            string PrinterName, 
            string Username,
            string Document,
            string Machinename,
            int Pages,
            int Copies,
            DateTime Submitted,
            string Status,
            int PagesPrinted,
            bool Paused,
            bool Deleted,
            bool Deleting,
            bool Printed,
            bool Printing,
            bool InError,
            bool Offline,
            bool PaperOut,
            bool UserInterventionRequired,
            int QueuedTime,
            int JobSize,
            int JobId);

        public abstract void OnJobSet(
            string PrinterName, 
            string Username,
            string Document,
            string Machinename,
            int Pages,
            int Copies,
            DateTime Submitted,
            string Status,
            int PagesPrinted,
            bool Paused,
            bool Deleted,
            bool Deleting,
            bool Printed,
            bool Printing,
            bool InError,
            bool Offline,
            bool PaperOut,
            bool UserInterventionRequired,
            int QueuedTime,
            int JobSize,
            int JobId
            );

        public abstract void OnJobWritten(
            string PrinterName,
            string Username,
            string Document,
            string Machinename,
            int Pages,
            int Copies,
            DateTime Submitted,
            string Status,
            int PagesPrinted,
            bool Paused,
            bool Deleted,
            bool Deleting,
            bool Printed,
            bool Printing,
            bool InError,
            bool Offline,
            bool PaperOut,
            bool UserInterventionRequired,
            int QueuedTime,
            int JobSize,
            int JobId
            );

        /// <summary>
        /// Has no parameters, so anything an implementation needs when stopping must come from its
        /// own fields.
        /// </summary>
        public abstract void OnStopService();
                
    }
}
