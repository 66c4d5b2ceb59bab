/*
 * Declares an abstract printer-level contract: a write-only CommandLine setter, one callback with
 * a printer's location, job count, status flags and server, share, port and driver details, and a
 * stop callback.
 */
namespace PrinterMonitorListnerbase
{
    public abstract class PrinterMonitorListenerBase
    {
        public abstract string CommandLine { set; }

        /// <summary>
        /// Each status condition is its own bool, so several, such as IsOffline and IsOutOfPaper,
        /// can be true in one call.
        /// </summary>
        public abstract void OnPrinterInformationChanged(
            string PrinterName,
            string Location,
            string Comment,
            int JobCount,
            bool IsReady,
            bool IsDoorOpen,
            bool IsInError,
            bool IsInitialising,
            bool IsAwaitingManualFeed,
            bool IsOutOfToner,
            bool IsUnavailable,
            bool IsOffline,
            bool IsOutOfMemory,
            bool IsOutputBinFull,
            bool IsPaperJammed,
            bool IsOutOfPaper,
            bool IsPaused,
            bool IsDeletingJob,
            bool IsInPowerSave,
            bool IsPrinting,
            bool IsWaitingOnUserIntervention,
            bool IsWarmingUp,
            string ServerName,
            string ShareName,
            string PortName,
            string DriverName,
            string SeperatorFilename,
            string PrintProcessor,
            string DefaultDataType,
            string Parameters
            );

        public abstract void OnStopService();

    }
}
