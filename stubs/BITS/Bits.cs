// Stand-in for the MSDN BITS wrapper sample (Microsoft.Msdn.Samples.BITS over the BITS COM service). Only the
// members the parts call. A job really downloads: ResumeJob fetches each file over HTTP (WebRequest, so http_proxy
// applies) on a background thread into "<local>.bits.tmp"; Complete() renames it to the local name, as BITS does.
// Jobs live as long as the process.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

namespace Microsoft.Msdn.Samples.BITS
{
    public enum JobPriority { Foreground = 0, High = 1, Normal = 2, Low = 3 }
    public enum JobState { Queued = 0, Connecting = 1, Transferring = 2, Suspended = 3, Error = 4, TransientError = 5, Transferred = 6, Acknowledged = 7, Cancelled = 8 }

    public class JobProgress
    {
        /// <summary>ulong.MaxValue while the size is not known (BG_SIZE_UNKNOWN).</summary>
        public ulong BytesTotal = ulong.MaxValue;
        public ulong BytesTransferred;
    }

    public class Job
    {
        internal static readonly List<Job> All = new List<Job>();
        readonly List<KeyValuePair<string, string>> files = new List<KeyValuePair<string, string>>();
        internal event EventHandler Finished;

        internal Job(string displayName, string description) { DisplayName = displayName; Description = description; }

        public string DisplayName { get; }
        public string Description { get; }
        public JobPriority Priority { get; set; } = JobPriority.Normal;
        public JobState State { get; private set; } = JobState.Suspended;
        public JobProgress Progress { get; } = new JobProgress();
        public int ErrorCount { get; private set; }

        public void AddFile(string localName, string remoteName) { files.Add(new KeyValuePair<string, string>(localName, remoteName)); }

        public void ResumeJob()
        {
            State = JobState.Transferring;
            new Thread(Transfer) { IsBackground = true }.Start();
        }

        void Transfer()
        {
            try
            {
                foreach (var f in files)
                {
                    var request = WebRequest.Create(f.Value);
                    using (var response = request.GetResponse())
                    using (var input = response.GetResponseStream())
                    using (var output = File.Create(f.Key + ".bits.tmp"))
                    {
                        Progress.BytesTotal = response.ContentLength >= 0 ? (ulong)response.ContentLength : ulong.MaxValue;
                        var buffer = new byte[8192];
                        int n;
                        while (State == JobState.Transferring && (n = input.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            output.Write(buffer, 0, n);
                            Progress.BytesTransferred += (ulong)n;
                        }
                    }
                }
                if (State == JobState.Transferring) State = JobState.Transferred;
            }
            catch (Exception)
            {
                ErrorCount++;
                State = JobState.Error;
            }
            Finished?.Invoke(this, EventArgs.Empty);
        }

        public void Complete()
        {
            foreach (var f in files)
            {
                if (File.Exists(f.Key + ".bits.tmp"))
                {
                    if (File.Exists(f.Key)) File.Delete(f.Key);
                    File.Move(f.Key + ".bits.tmp", f.Key);
                }
            }
            State = JobState.Acknowledged;
            lock (All) All.Remove(this);
        }

        public void Cancel()
        {
            State = JobState.Cancelled;
            foreach (var f in files)
                try { File.Delete(f.Key + ".bits.tmp"); } catch { }
            lock (All) All.Remove(this);
        }
    }

    public class JobCollection : IEnumerable
    {
        readonly List<Job> jobs;
        internal JobCollection(List<Job> jobs) { this.jobs = jobs; }
        public int Count { get { return jobs.Count; } }
        public IEnumerator GetEnumerator() { return jobs.GetEnumerator(); }
    }

    public class Manager
    {
        /// <summary>Creates a job; the two numbers are the sample's retry delay and no-progress timeout (seconds).</summary>
        public Job CreateJob(string displayName, string description, int retryDelay, int noProgressTimeout)
        {
            var job = new Job(displayName, description);
            lock (Job.All) Job.All.Add(job);
            return job;
        }

        public JobCollection GetListofJobs()
        {
            lock (Job.All) return new JobCollection(new List<Job>(Job.All));
        }
    }

    public class JobEventArgs : EventArgs
    {
        public Job Job { get; internal set; }
        public string JobName { get { return Job.DisplayName; } }
    }

    public class JobErrorEventArgs : JobEventArgs { }

    public class JobEvents
    {
        public delegate void JobTransferredEventHandler(object sender, JobEventArgs e);
        public delegate void JobErrorEventHandler(object sender, JobErrorEventArgs e);

        public event JobTransferredEventHandler JobTransferred;
        public event JobErrorEventHandler JobError;

        /// <summary>Raises JobTransferred or JobError when the job's transfer ends.</summary>
        public void AddJob(Job job)
        {
            job.Finished += (s, e) =>
            {
                if (job.State == JobState.Error) JobError?.Invoke(this, new JobErrorEventArgs { Job = job });
                else JobTransferred?.Invoke(this, new JobEventArgs { Job = job });
            };
        }
    }
}
