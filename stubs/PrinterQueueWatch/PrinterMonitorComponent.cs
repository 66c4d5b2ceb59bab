// Stand-in for the printer-watching library over the Windows spooler, which is not here.
// A printer's queue is the folder spool/<device name> under the working directory: a file
// appearing there is a job added, written to is job written, renamed is job set, removed is job
// deleted. Printer information changed is raised when monitoring starts and whenever the number
// of jobs changes. Nothing else of a printer is simulated.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;

namespace PrinterQueueWatch
{
    public class PrinterMonitorComponent : Component
    {
        private enum JobEvent { Added, Set, Written, Deleted }

        private readonly Dictionary<string, PrintJob> _jobs = new Dictionary<string, PrintJob>();
        private FileSystemWatcher _watcher;
        private int _lastJobId;

        public PrinterMonitorComponent(string deviceName)
        {
            DeviceName = deviceName;
        }

        public string DeviceName { get; }

        public event EventHandler<PrinterEventArgs> PrinterInformationChanged;
        public event EventHandler<PrintJobEventArgs> JobAdded;
        public event EventHandler<PrintJobEventArgs> JobSet;
        public event EventHandler<PrintJobEventArgs> JobWritten;
        public event EventHandler<PrintJobEventArgs> JobDeleted;

        public bool Monitoring
        {
            get { return _watcher != null; }
            set
            {
                if (value == Monitoring) return;
                if (!value)
                {
                    _watcher.Dispose();
                    _watcher = null;
                    return;
                }
                string queue = Path.Combine("spool", DeviceName);
                Directory.CreateDirectory(queue);
                _watcher = new FileSystemWatcher(Path.GetFullPath(queue));
                _watcher.Created += (s, e) => OnFile(e.Name, e.FullPath, JobEvent.Added);
                _watcher.Changed += (s, e) => OnFile(e.Name, e.FullPath, JobEvent.Written);
                _watcher.Renamed += (s, e) => OnRenamed(e.OldName, e.Name, e.FullPath);
                _watcher.Deleted += (s, e) => OnFile(e.Name, e.FullPath, JobEvent.Deleted);
                _watcher.EnableRaisingEvents = true;
                RaisePrinterInformationChanged();
            }
        }

        private void OnFile(string name, string path, JobEvent kind)
        {
            PrintJob job;
            lock (_jobs)
            {
                if (kind == JobEvent.Added)
                {
                    job = new PrintJob { PrinterName = DeviceName, JobId = ++_lastJobId, Submitted = DateTime.Now };
                    _jobs[name] = job;
                }
                else if (!_jobs.TryGetValue(name, out job))
                {
                    return;
                }
                if (kind == JobEvent.Deleted)
                {
                    _jobs.Remove(name);
                    job.Deleted = true;
                }
                job.Document = name;
                ReadSpoolFile(job, path);
                EventHandler<PrintJobEventArgs> handler = kind == JobEvent.Added ? JobAdded : kind == JobEvent.Set ? JobSet : kind == JobEvent.Written ? JobWritten : JobDeleted;
                handler?.Invoke(this, new PrintJobEventArgs(job));
                if (kind == JobEvent.Added || kind == JobEvent.Deleted)
                    RaisePrinterInformationChanged();
            }
        }

        private void OnRenamed(string oldName, string name, string path)
        {
            lock (_jobs)
            {
                PrintJob job;
                if (!_jobs.TryGetValue(oldName, out job)) return;
                _jobs.Remove(oldName);
                _jobs[name] = job;
            }
            OnFile(name, path, JobEvent.Set);
        }

        // Size and pages come from the spool file while it is there; a removed job keeps its last values.
        private static void ReadSpoolFile(PrintJob job, string path)
        {
            if (!File.Exists(path)) return;
            byte[] data = File.ReadAllBytes(path);
            job.JobSize = data.Length;
            job.Pages = 1;
            foreach (byte b in data)
                if (b == '\f') job.Pages++;
        }

        private void RaisePrinterInformationChanged()
        {
            PrinterInformationChanged?.Invoke(this, new PrinterEventArgs(new PrinterInformation { PrinterName = DeviceName, JobCount = _jobs.Count }));
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Monitoring = false;
            base.Dispose(disposing);
        }
    }
}
