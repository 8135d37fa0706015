// Stand-in for SharpBITS.Base, the .NET wrapper of the Windows Background Intelligent Transfer
// Service (BITS): no registry serves it, and BITS is a Windows service. It holds only the members
// that TouchUpdater.UpdaterControl calls. Jobs live in this process; Resume downloads the added
// files over HTTP on a thread of its own into temporary files, and Complete moves them into place.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

namespace SharpBits.Base
{
    public enum JobType { Download }

    public enum JobPriority { ForeGround }

    public enum JobState { Suspended, Transferring, Transferred, Error, Acknowledged, Cancelled }

    public class BitsJobs : Dictionary<Guid, BitsJob> { }

    public class BitsManager
    {
        /// <summary>
        /// Jobs live in a static dictionary of this process and vanish with it, unlike BITS, where
        /// the system service holds jobs and they outlive the program that created them.
        /// </summary>
        private static readonly BitsJobs jobs = new BitsJobs();

        public BitsJobs EnumJobs()
        {
            BitsJobs copy = new BitsJobs();
            lock (jobs)
            {
                foreach (KeyValuePair<Guid, BitsJob> job in jobs)
                {
                    copy.Add(job.Key, job.Value);
                }
            }
            return copy;
        }

        public BitsJob CreateJob(String displayName, JobType jobType)
        {
            BitsJob job = new BitsJob(displayName, jobs);
            lock (jobs)
            {
                jobs.Add(job.JobId, job);
            }
            return job;
        }
    }

    public class JobProgress
    {
        public UInt64 BytesTransferred { get; internal set; }
        public UInt64 BytesTotal { get; internal set; }
    }

    public class BitsJob
    {
        private class BitsFile
        {
            public String RemoteName;
            public String LocalName;
            public String TemporaryName;
            public bool Transferred;
        }

        private readonly BitsJobs jobs;
        private readonly List<BitsFile> files = new List<BitsFile>();
        private Thread transfer;
        private volatile bool suspending;

        internal BitsJob(String displayName, BitsJobs jobs)
        {
            JobId = Guid.NewGuid();
            DisplayName = displayName;
            this.jobs = jobs;
            State = JobState.Suspended;
            Progress = new JobProgress();
        }

        internal Guid JobId { get; private set; }
        public String DisplayName { get; private set; }
        /// <summary>
        /// Priority is stored but never read here, whereas BITS uses it to schedule transfers.
        /// </summary>
        public JobPriority Priority { get; set; }
        public JobState State { get; private set; }
        public JobProgress Progress { get; private set; }

        public void AddFile(String remoteName, String localName)
        {
            lock (files)
            {
                files.Add(new BitsFile { RemoteName = remoteName, LocalName = localName, TemporaryName = Path.GetTempFileName() });
            }
        }

        /// <summary>
        /// Resume starts only a Suspended job, and a job with no files still runs on to
        /// Transferred; BITS also resumes a job in the Error state and refuses a job with no files.
        /// </summary>
        public void Resume()
        {
            if (State != JobState.Suspended)
            {
                return;
            }
            suspending = false;
            State = JobState.Transferring;
            transfer = new Thread(Transfer);
            transfer.IsBackground = true;
            transfer.Start();
        }

        // Downloads every file that isn't transferred yet; a file that a Suspend broke off starts again.
        private void Transfer()
        {
            try
            {
                Progress.BytesTransferred = 0;
                Progress.BytesTotal = 0;
                BitsFile[] pending;
                lock (files)
                {
                    pending = files.ToArray();
                }
                foreach (BitsFile file in pending)
                {
                    if (file.Transferred)
                    {
                        UInt64 length = (UInt64)new FileInfo(file.TemporaryName).Length;
                        Progress.BytesTotal += length;
                        Progress.BytesTransferred += length;
                        continue;
                    }
                    using (WebResponse response = WebRequest.Create(file.RemoteName).GetResponse())
                    using (Stream source = response.GetResponseStream())
                    using (Stream target = File.Create(file.TemporaryName))
                    {
                        if (response.ContentLength > 0)
                        {
                            Progress.BytesTotal += (UInt64)response.ContentLength;
                        }
                        byte[] buffer = new byte[81920];
                        int count;
                        while ((count = source.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            if (suspending)
                            {
                                return;
                            }
                            target.Write(buffer, 0, count);
                            Progress.BytesTransferred += (UInt64)count;
                        }
                    }
                    file.Transferred = true;
                }
                State = JobState.Transferred;
            }
            catch (Exception)
            {
                if (!suspending)
                {
                    State = JobState.Error;
                }
            }
        }

        public void Suspend()
        {
            suspending = true;
            if (transfer != null)
            {
                transfer.Join();
            }
            if (State == JobState.Transferring)
            {
                State = JobState.Suspended;
            }
        }

        public void Complete()
        {
            foreach (BitsFile file in files)
            {
                File.Delete(file.LocalName);
                File.Move(file.TemporaryName, file.LocalName);
            }
            End(JobState.Acknowledged);
        }

        public void Cancel()
        {
            Suspend();
            foreach (BitsFile file in files)
            {
                File.Delete(file.TemporaryName);
            }
            End(JobState.Cancelled);
        }

        private void End(JobState state)
        {
            State = state;
            lock (jobs)
            {
                jobs.Remove(JobId);
            }
        }
    }
}
