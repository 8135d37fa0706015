/*
 * Runs an update cycle for the one application named by a GUID. It fetches an XML feed and keeps
 * the entries whose version is newer than the DisplayVersion in the registry uninstall key. It
 * downloads each package through BITS, extracts the archives and launches the first installer.
 * Callers go through CheckUpdater (fills LoadList), then DownloadItem (sets each ZipPath), then
 * Install; each starts a worker thread, and results return as events posted on the Dispatcher
 * given to the constructor. The pending list lives in the static LoadList and is written to a
 * caret-separated file under APPDATA, so isNeedInstall and StaticInstall can continue from it in a
 * later run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using SharpBits.Base;
using System.Threading;
using System.Runtime.InteropServices;
using System.Xml;
using System.IO;
using Ionic.Zip;
using Microsoft.Win32;
using System.Diagnostics;
using System.Windows.Threading;
using SolneRen;

namespace TouchUpdater
{
    /// <summary>
    /// Interaction logic for UpdaterControl.xaml
    /// </summary>

    public partial class UpdaterControl : System.Windows.Controls.UserControl
    {
        #region Public Event
        /// <summary>
        /// Handler signatures for the four public events. Events are posted to the constructor's
        /// Dispatcher, except install results and StopDownload's stop notice, which are raised on
        /// the thread that produces them.
        /// </summary>
        public delegate void CheckUpdaterEventHandler(object sender, CheckUpdaterEventArgs e);
        public delegate void InstallerEventHandler(object sender, InstallerEventArgs e);
        public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);

        /// <summary>
        /// ProgressEvent carries byte progress of the current BITS job, relayed from StatCheck;
        /// DownloadItemEvent reports the result of each item together with item counts.
        /// </summary>
        public event ProgressEventHandler ProgressEvent;
        public event ProgressEventHandler DownloadItemEvent;
        public event InstallerEventHandler InstallEvent;
        public event CheckUpdaterEventHandler CheckUpdaterEvent;
        /// <summary>
        /// Status strings returned by the check, parse, unzip and install-state methods and carried
        /// in event arguments; callers compare results against these constants.
        /// </summary>
        public static class UpdaterMessage
        {
            public const string NeedUpdate         = "Need Update";
            public const string NoUpdate           = "No Update";
            public const string NeedDownload       = "Need Download";
            public const string DownloadSuccess    = "Download Success";
            public const string Downloading        = "Downloading";
            public const string DownloadFail       = "Download Fail";
            public const string DownloadStop       = "Download Stop";
            public const string InstallFinish      = "Install Finish";
            public const string NeedInstall        = "Need Install";
            public const string GetUpdateFail      = "Get Update Fail";
            public const string GetUpdateSuccess   = "Get Update Success";
            public const string XMLNoData          = "XML No Data";
            public const string ParserDone         = "Parser Done";
            public const string UnZipSuccess       = "UnZip Success";
            public const string UnZipFail          = "UnZip Fail";
            public const string LaunchInstall      = "Launch Install";
        }
        // Create a BitsManager
        private static BitsManager bmanager = new BitsManager();
        /// <summary>
        /// The BITS job for the current download, handed to the StatCheck built in DownloadItem.
        /// </summary>
        private static BitsJob newJob = null;
        /// <summary>
        /// Download result code: 0 success, 1 transferring, 2 failed or stopped; DownloadItem
        /// returns it after reading StatCheck's final value.
        /// </summary>
        private static int DownloadState = 0;
        /// <summary>
        /// StatCheck.Check sets this when the job reaches an end state, and DownloadItem blocks on
        /// it until then.
        /// </summary>
        private static AutoResetEvent are = new AutoResetEvent(false);
        /// <summary>
        /// Holds the feed fetched by downloadXmlDoc until parserXml reads it.
        /// </summary>
        XmlDocument xmlDoc = new XmlDocument();
        /// <summary>
        /// Pending updates. Being static, all instances and the static install methods share one
        /// list, which SortList orders and the upgrade list file mirrors.
        /// </summary>
        private static List<Xml_Info> LoadList = new List<Xml_Info>();
        /// <summary>
        /// Uninstall roots searched by GetCurrentVersion, the Wow6432Node path first and the native
        /// path second.
        /// </summary>
        private static String Uninstall_Path = "SOFTWARE\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\";
        private static String Uninstall_PathX86 = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\";
        /// <summary>
        /// GUID of the application being updated, set by the constructor; it filters feed entries
        /// and prefixes the upgrade list file name.
        /// </summary>
        private static String AP_GUID = "";

        /// <summary>
        /// Hides the inherited Dispatcher with the one passed to the constructor, so every
        /// BeginInvoke in this class posts there.
        /// </summary>
        private new System.Windows.Threading.Dispatcher Dispatcher;
       /// <summary>
       /// StatCheck of the latest download; StopDownload sets its Stop flag.
       /// </summary>
       public StatCheck sc;
        private bool NeedUpdater;
        private bool Stop;
        /// <summary>
        /// Worker thread of the latest CheckUpdater, DownloadItem or Install call; StopCheckUpdater
        /// and StopDownload abort it.
        /// </summary>
        private System.Threading.Thread beginInvokeThread;
       /// <summary>
       /// Error text filled by GetXmlData; an empty string means the fetch succeeded.
       /// </summary>
       String szErrorMsg = String.Empty;
        /// <summary>
        /// Event data in two shapes: byte progress from the first constructor, item counts from the
        /// second; fields of the shape not used keep their defaults.
        /// </summary>
        public class ProgressEventArgs : EventArgs
        {
            private UInt64 _transferredByte;
            private UInt64 _totalByte;
            private Double _transferredPercent;
            private String _downloadState;
            private int _totalItem;
            private int _currentItem;
            private String _currentItemState;
            private int _totalInstaller;

            public ProgressEventArgs(UInt64 transferredByte,
                                     UInt64 totalByte,
                                     String DownloadState)
            {
                _totalByte = totalByte;
                _transferredByte = transferredByte;
                // The value is a fraction, not scaled to 100: 512 of 1024 bytes gives 0.5.
                _transferredPercent = (double)_transferredByte / _totalByte;
                // With a total of zero, 0/0 yields NaN, which fails the >= 0 test and is replaced
                // by 0; this covers the stop and fail notices built with (0, 0).
                if (!(_transferredPercent >= 0))
                {
                    _transferredPercent = 0;
                }
                _downloadState = DownloadState;
            }

            /// <summary>
            /// Item shape used by DownloadItemEvent: total items, index of the current item, its
            /// state, and the count finished so far (passed in as totalInstaller).
            /// </summary>
            public ProgressEventArgs(int totalItem,
                                     int currentItem,
                                     String currentItemState,
                                     int totalInstaller)
            {
                _totalItem = totalItem;
                _currentItem = currentItem;
                _currentItemState = currentItemState;
                _totalInstaller = totalInstaller;
            }
            
            public UInt64 TotalByte
            {
                get { return _totalByte; }
            }

            public UInt64 TransferredByte
            {
                get { return _transferredByte; }
            }

            public Double TransferredPercent
            {
                get { return _transferredPercent; }
            }

            public String DownloadState
            {
                get { return _downloadState; }
            }

            public int TotalItem
            {
                get { return _totalItem; }
            }

            public int CurrentItem
            {
                get { return _currentItem; }
            }

            public String CurrentItemState
            {
                get { return _currentItemState; }
            }

            public int TotalInstaller
            {
                get { return _totalInstaller; }
            }
        }

        /// <summary>
        /// Raised with true both when an installer exits and when extraction or launching fails, so
        /// IsExited alone does not tell which happened.
        /// </summary>
        public class InstallerEventArgs : EventArgs
        {
            private bool _isExited;

            public InstallerEventArgs(bool isExited)
            {
                _isExited = isExited;
            }

            public bool IsExited
            {
                get { return _isExited; }
            }
        }

        /// <summary>
        /// Carries the UpdaterMessage result produced by CheckUpdaterProcess.
        /// </summary>
        public class CheckUpdaterEventArgs : EventArgs
        {
            private String updaterMessage;

            public CheckUpdaterEventArgs(String UM)
            {
                updaterMessage = UM;
            }

            public String CheckUpdaterResult
            {
                get { return updaterMessage; }
            }
        }

        /// <summary>
        /// Polls a BITS job from a timer and turns its state into progress events and a result code
        /// for DownloadItem.
        /// </summary>
        public class StatCheck
        {
            public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);
            public event ProgressEventHandler ProgressEvent;

            private BitsJob _bitsJob;
            public int _downloadState;
            private System.Windows.Threading.Dispatcher Dispatcher;
            /// <summary>
            /// Set by StopDownload. The next tick then suspends the job rather than cancelling it,
            /// so the job stays in BITS under its saved display name and a later DownloadItem can
            /// pick it up again.
            /// </summary>
            public bool Stop;

            /// <summary>
            /// Stores the job, starting state and dispatcher in fields; DownloadItem reads the
            /// outcome from _downloadState after its wait ends.
            /// </summary>
            public StatCheck(ref BitsJob bitsJob, ref int downloadState, System.Windows.Threading.Dispatcher Dispatcher)
            {
                _bitsJob = bitsJob;
                _downloadState = downloadState;
                this.Dispatcher = Dispatcher;
            }

            /// <summary>
            /// Timer callback, first run after 1 s and then every 500 ms; stateInfo is the shared
            /// AutoResetEvent.
            /// </summary>
            public void Check(object stateInfo)
            {
                AutoResetEvent autoEvent = (AutoResetEvent)stateInfo;
                // Cleared on every tick; only the end-state branches below set it, which releases
                // DownloadItem.
                autoEvent.Reset();
                try
                {
                    // The job is nulled once an end state is handled, so ticks arriving before the
                    // timer is disposed do nothing.
                    if (_bitsJob != null)
                    {
                        // Each tick posts the current byte counts to the dispatcher; the try also
                        // absorbs the exception thrown when no handler is attached.
                        ThreadStart Thread_progress = () =>
                        {
                            try
                            {
                                ProgressEvent(this, new ProgressEventArgs(_bitsJob.Progress.BytesTransferred, _bitsJob.Progress.BytesTotal, UpdaterMessage.Downloading));
                            }
                            catch
                            {
                            }
                        };
                        Dispatcher.BeginInvoke(Thread_progress);

                        // Stop is tested after the progress post, so a stopped job still sends one
                        // Downloading notice before DownloadStop.
                        if (Stop)
                        {
                            ThreadStart Thread_stop = () =>
                            {
                                try
                                {
                                    ProgressEvent(this, new ProgressEventArgs(0, 0, UpdaterMessage.DownloadStop));
                                }
                                catch
                                {
                                }
                            };
                            Dispatcher.BeginInvoke(Thread_stop);
                            // Suspend keeps the job and its partial data; result 2 marks the item
                            // as not finished.
                            _bitsJob.Suspend();
                            _bitsJob = null;
                            _downloadState = 2;
                            autoEvent.Set();
                        }
                        else if (_bitsJob.State != JobState.Transferring)
                        {
                            if (_bitsJob.State == JobState.Transferred)
                            {
                                // Complete makes BITS commit the downloaded file to its
                                // destination path; only after that does the item count as success
                                // (0).
                                _bitsJob.Complete();
                                _bitsJob = null;
                                _downloadState = 0;
                                autoEvent.Set();
                            }
                            else if (_bitsJob.State == JobState.Error)
                            {
                                ThreadStart Thread_fail = () =>
                                {
                                    try
                                    {
                                        ProgressEvent(this, new ProgressEventArgs(0, 0, UpdaterMessage.DownloadFail));
                                    }
                                    catch
                                    {
                                    }
                                };
                                Dispatcher.BeginInvoke(Thread_fail);
                                // Cancel removes the failed job from BITS before the result is set
                                // to 2.
                                _bitsJob.Cancel();
                                _bitsJob = null;
                                _downloadState = 2;
                                autoEvent.Set();
                            }
                            else if (_bitsJob.State == JobState.Acknowledged)
                            {
                                _bitsJob = null;
                                _downloadState = 0;
                                autoEvent.Set();
                            }
                            else if (_bitsJob.State == JobState.Cancelled)
                            {
                                _bitsJob = null;
                                _downloadState = 2;
                                autoEvent.Set();
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    ThreadStart Thread_error = () =>
                    {
                        try
                        {
                            ProgressEvent(this, new ProgressEventArgs(0, 0, UpdaterMessage.DownloadFail));
                        }
                        catch
                        {
                        }
                    };
                    Dispatcher.BeginInvoke(Thread_error);
                    if (_bitsJob != null)
                    {
                        _bitsJob.Cancel();
                    }
                    _bitsJob = null;
                    _downloadState = 2;
                    autoEvent.Set();
                }
            }
        }
        #endregion

        #region ProgressEvent
        private delegate void beginInvokeDelegate();

        /// <summary>
        /// The dispatcher given here receives all posted events. The GUID goes into a static field,
        /// so the most recently built instance sets it for all of them.
        /// </summary>
        public UpdaterControl(System.Windows.Threading.Dispatcher Dispatcher,String ap_guid)
        {
            InitializeComponent();
            AP_GUID = ap_guid;
            this.Dispatcher = Dispatcher;
        }

        /// <summary>
        /// Downloads one file through BITS synchronously: it blocks the calling thread until
        /// StatCheck signals an end state, then returns 0 for success or 2 for failure or stop. It
        /// is called from the DownloadProcess worker thread.
        /// </summary>
        private int DownloadItem(String _SrcPath, String _DstPath, String _szStatistic)
        {
            DownloadState = 0;

            // The destination folder is created first if it is missing.
            FileInfo fi = new FileInfo(_DstPath);
            if (!fi.Directory.Exists)
            {
                System.IO.Directory.CreateDirectory(fi.Directory.FullName);
            }

            newJob = null;

            String str = null;
            // Reuses a job whose display name matches the name saved by an earlier run, so an
            // interrupted or suspended download continues. If the file is absent, str stays null
            // and no job matches.
            ReadDownloadJobName(ref str);
            BitsJobs bjs = bmanager.EnumJobs();

            foreach (BitsJob bjob in bjs.Values)
            {
                if (bjob.DisplayName.Equals(str))
                {
                    newJob = bjob;
                    break;
               }
            }

            if (newJob == null)
            {
                // A new job gets a name built from a fresh GUID. The name is saved before the job
                // is created, so a later run can find the job again.
                String szJobName = "ALRIRIO [" + System.Guid.NewGuid().ToString() + "] ACERTOUCH";
                SaveDownloadJobName(szJobName);
                newJob = bmanager.CreateJob(szJobName, JobType.Download);
                newJob.Priority = JobPriority.ForeGround;
            }

            //Download file
            String filePath = _SrcPath + _szStatistic;

            // _szStatistic is appended to the source URL; DownloadProcess passes an empty string.
            newJob.AddFile(filePath, _DstPath);
            DownloadState = 1;
            // A new StatCheck is built for every file, so StopDownload affects only the current
            // one.
            sc = new StatCheck(ref newJob, ref DownloadState, this.Dispatcher);
            sc.ProgressEvent +=new StatCheck.ProgressEventHandler(sc_ProgressEvent);
            // Cleared before Resume so that a signal left over from a previous download cannot end
            // this wait early.
            are.Reset();
            newJob.Resume();
            TimerCallback timercallback = new TimerCallback(sc.Check);
            // First check after 1000 ms, then every 500 ms until disposed.
            Timer timer = new Timer(timercallback, are, 1000, 500);
            are.WaitOne();
            // The result comes from the StatCheck, which sets its own state before signalling.
            DownloadState = sc._downloadState;
            timer.Dispose();
            return DownloadState;
        }

        /// <summary>
        /// Relays StatCheck progress as this control's ProgressEvent; when called from Check's
        /// posts it already runs on the dispatcher thread.
        /// </summary>
        private void sc_ProgressEvent(object sender, ProgressEventArgs e)
        {
            ProgressEvent(this, new ProgressEventArgs(e.TransferredByte, e.TotalByte, e.DownloadState));
        }

        /// <summary>
        /// Saves the current BITS job name in the updater folder under APPDATA, overwriting any
        /// earlier name.
        /// </summary>
        private static void SaveDownloadJobName(String info)
        {
            String filePath = System.Environment.GetEnvironmentVariable("APPDATA") + "\\TouchGadget\\Updater\\DownloadJobName.txt";
            TextWriter tw = new StreamWriter(filePath);
            tw.WriteLine(info);
            tw.Close();
        }

        /// <summary>
        /// Leaves str holding the last line of the file. Returns true whenever the file exists,
        /// even if reading it failed.
        /// </summary>
        private static  bool ReadDownloadJobName(ref String str)
        {
            String filePath = System.Environment.GetEnvironmentVariable("APPDATA") + "\\TouchGadget\\Updater\\DownloadJobName.txt";
            if (!System.IO.File.Exists(filePath))
            {
                return false;
            }
            else
            {
                try
                {
                    TextReader tr = new StreamReader(filePath);
                    while (tr.Peek() != -1)
                    {
                        try
                        {
                            str = tr.ReadLine();
                        }
                        catch
                        {
                        }
                    }
                    tr.Close();
                }
                catch
                {
                }


                return true;
            }
           
        }
        
        /// <summary>
        /// Fetches the feed with GetXmlData and loads it into xmlDoc. An empty error string means
        /// success; "502" is reported as NoUpdate; any other error, or XML that fails to load,
        /// gives GetUpdateFail.
        /// </summary>
        private String downloadXmlDoc()
        {
            szErrorMsg = String.Empty;
            String  szXML = AlririoHTTP.GetXmlData(ref szErrorMsg);
            try
            {
                if (szErrorMsg.Equals(""))
                {
                    xmlDoc.LoadXml(szXML);
                    return UpdaterMessage.GetUpdateSuccess;
                }
                else if (szErrorMsg.Equals("502"))
                {
                    return UpdaterMessage.NoUpdate;
                }
                else
                {
                    return UpdaterMessage.GetUpdateFail;
                }
            }
            catch (Exception)
            {
                return UpdaterMessage.GetUpdateFail;
            }
        }

        /// <summary>
        /// Rebuilds LoadList from xmlDoc. For each child of every Application element it collects
        /// the InstallType, InstallFile, Version and GUID attributes. It keeps the entry when the
        /// type is "U", the GUID contains AP_GUID (as given or upper-cased), all four fields are
        /// non-empty and the feed version is newer than the installed one. A feed without a root
        /// element yields NoUpdate.
        /// </summary>
        private String parserXml()
        {
            
            LoadList.Clear();
            if (xmlDoc.DocumentElement == null)
            {
                return UpdaterMessage.NoUpdate;
            }
            foreach (XmlNode childNodeApplication in xmlDoc.DocumentElement.ChildNodes)
            {
                if (childNodeApplication.Name.Equals("Application"))
                {
                    foreach (XmlNode childNode_Args in childNodeApplication.ChildNodes)
                    {
                        {
                             Xml_Info xinfo = new Xml_Info();
                            foreach (XmlAttribute att in childNode_Args.Attributes)
                            {
                                if (att.Name.Equals("InstallType"))
                                {
                                    xinfo.Type = att.Value;
                                }
                                if (att.Name.Equals("InstallFile"))
                                {
                                    xinfo.InstallFile = att.Value;
                                }
                                if (att.Name.Equals("Version"))
                                {
                                    xinfo.Version = att.Value;
                                }
                                if (att.Name.Equals("GUID"))
                                {
                                    xinfo.GUID = att.Value;
                                }
                            }       
                            // Fields start as "", so a missing attribute leaves an empty string
                            // here rather than null.
                            if (xinfo.Type.Equals("U"))
                            {
                                if (xinfo.GUID.Contains(AP_GUID) || xinfo.GUID.Contains(AP_GUID.ToUpper()))
                                {
                                    // CheckIsDataReady runs first, and && skips the registry
                                    // lookup for incomplete entries.
                                    if (CheckIsDataReady(xinfo) && CheckHasNew(xinfo))
                                    {
                                        LoadList.Add(xinfo);
                                        NeedUpdater = true;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return UpdaterMessage.ParserDone;
        }

        /// <summary>
        /// Orders LoadList by version, then by GUID. Because LINQ OrderBy is stable, the second
        /// pass groups entries by GUID and keeps versions ascending inside each group: (B, 2.0),
        /// (A, 1.10), (A, 1.9) becomes A 1.9, A 1.10, B 2.0. Always returns an empty string.
        /// </summary>
        private String SortList()
        {
            List<Xml_Info> tempList = new List<Xml_Info>();
            foreach (Xml_Info p in LoadList.OrderBy(p => p.Version, Comparer<String>.Create(CompareVersion)))
            {
                tempList.Add(p);
            }
            LoadList.Clear();
            foreach (Xml_Info p in tempList.OrderBy(p => p.GUID))
            {
                LoadList.Add(p);
            } 
            return "";
        }

        /// <summary>
        /// Sorts the saved upgrade list and writes it back to its file.
        /// </summary>
        public void SortListTest()
        {
            ReadUpgradeListFile();
            SortList();
            SaveUpgradeListFile();
        }

        /// <summary>
        /// An entry is usable only when all four fields taken from the feed are non-empty.
        /// </summary>
        private Boolean CheckIsDataReady(Xml_Info info)
        {
            if (info.GUID.Length == 0 ||
                info.InstallFile.Length == 0 ||
                info.Type.Length == 0 ||
                info.Version.Length == 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// True only when an installed version exists and the candidate compares as exactly 1
        /// against it, so applications with no uninstall entry are never offered.
        /// </summary>
        private static Boolean CheckHasNew(Xml_Info info)
        {
            String CurrentVersion = GetCurrentVersion(info.GUID);
            if (String.IsNullOrEmpty(CurrentVersion))
            {
                return false;
            }
            if (CompareVersion(info.Version, CurrentVersion) == 1)
            {
                return true;
            }
            return false;

        }

        /// <summary>
        /// Compares as System.Version when both strings parse, so "1.10" ranks above "1.9".
        /// Otherwise it falls back to String.CompareTo, under which "1.10" would sort first.
        /// </summary>
        private static int CompareVersion(String x, String y)
        {
            Version vx, vy;
            if (Version.TryParse(x, out vx) && Version.TryParse(y, out vy))
            {
                return vx.CompareTo(vy);
            }
            return x.CompareTo(y);
        }

        /// <summary>
        /// Reads DisplayVersion from the uninstall key named by the GUID, trying the Wow6432Node
        /// path before the native path. Returns "" when neither key nor the value exists.
        /// </summary>
        public static String GetCurrentVersion(String guid)
        {
            RegistryKey UninstallRootKey = Registry.LocalMachine;
            if (UninstallRootKey == null)
            {
                return "";
            }
            RegistryKey SubKeyPath = UninstallRootKey.OpenSubKey(Uninstall_Path + guid);
            if (SubKeyPath == null)
            {
                SubKeyPath = UninstallRootKey.OpenSubKey(Uninstall_PathX86 + guid);
                if (SubKeyPath == null)
                {
                    return "";
                }
            }
            Object InstallVersion = SubKeyPath.GetValue("DisplayVersion");
            SubKeyPath.Close();
            if (InstallVersion == null)
            {
                return "";
            }
            return InstallVersion.ToString();
        }
        #endregion

        #region Download File

        /// <summary>
        /// Worker-thread loop that downloads each LoadList entry in order and records its local ZIP
        /// path. The local name is InstallFile from its last backslash on, appended to the APPDATA
        /// updater folder, so "x\pkg.zip" becomes "...\Updater\pkg.zip". The first failure ends the
        /// loop, and later entries keep an empty ZipPath.
        /// </summary>
        private void DownloadProcess()
        {
            String szBaseUrl = "http://download.example/GDFiles\\";
            String DownLoadPath = System.Environment.GetEnvironmentVariable("APPDATA") + "\\TouchGadget\\Updater";

            int finishItem = 0;

            for (int i = 0; i < LoadList.Count; i++)
            {
                int currentItem = 0;
                ThreadStart Thread_beginInvoke = null;
                ThreadStart Thread_beginInvoke1 = null;

                // A file already present at the destination counts as downloaded, and BITS is
                // skipped for it.
                if (System.IO.File.Exists(DownLoadPath + LoadList[i].InstallFile.Substring(LoadList[i].InstallFile.LastIndexOf("\\"))))
                {
                    // The lambda reads currentItem when the dispatcher runs it, after currentItem
                    // is set below, so it reports i + 1; finishItem is incremented there, on the
                    // dispatcher thread.
                    Thread_beginInvoke1 = () =>
                    {
                        try
                        {
                            DownloadItemEvent(this, new ProgressEventArgs(LoadList.Count, currentItem, UpdaterMessage.DownloadSuccess, ++finishItem));
                        }
                        catch
                        {
                        }
                    };

                    LoadList[i].ZipPath = DownLoadPath + LoadList[i].InstallFile.Substring(LoadList[i].InstallFile.LastIndexOf("\\"));
                    // Saving after each item lets UpdateLoadList tell downloaded entries
                    // (non-empty ZipPath) from pending ones in a later run.
                    SaveUpgradeListFile();

                    currentItem = (i + 1);
                    Dispatcher.BeginInvoke(Thread_beginInvoke1);
                    continue;
                }

                // Blocks until this file's BITS job ends.
                int state = DownloadItem(szBaseUrl + LoadList[i].InstallFile, DownLoadPath + LoadList[i].InstallFile.Substring(LoadList[i].InstallFile.LastIndexOf("\\")), "");//status : 0 success; 1 download; 2 fail;
                if (state == 0)
                {
                    Thread_beginInvoke = () =>
                    {
                        try
                        {
                            DownloadItemEvent(this, new ProgressEventArgs(LoadList.Count, currentItem, UpdaterMessage.DownloadSuccess, ++finishItem));
                        }
                        catch
                        {
                        }
                    };
                    LoadList[i].ZipPath = DownLoadPath + LoadList[i].InstallFile.Substring(LoadList[i].InstallFile.LastIndexOf("\\"));
                    SaveUpgradeListFile();


                    currentItem = (i + 1);
                    Dispatcher.BeginInvoke(Thread_beginInvoke);
                }
                else if (state == 2)
                {
                    Thread_beginInvoke = () =>
                    {
                        try
                        {
                            DownloadItemEvent(this, new ProgressEventArgs(LoadList.Count, currentItem, UpdaterMessage.DownloadFail, finishItem));
                        }
                        catch
                        {
                        }
                    };
                    // On failure the reported index is the zero-based i rather than i + 1, and
                    // finishItem is passed without being incremented.
                    currentItem = i;
                    Dispatcher.BeginInvoke(Thread_beginInvoke);
                    return;
                }
            }
        }

        /// <summary>
        /// Runs GetXMLAndParser on a new worker thread; the result returns as CheckUpdaterEvent on
        /// the dispatcher.
        /// </summary>
        public void CheckUpdater()
        {
            beginInvokeThread = new System.Threading.Thread(CheckUpdaterProcess);
            beginInvokeThread.Start();
        }

        /// <summary>
        /// Aborts whichever worker thread was started last.
        /// </summary>
        public void StopCheckUpdater()
        {
            beginInvokeThread.Abort();
        }

        private void CheckUpdaterProcess()
        {
            String szRet = GetXMLAndParser();
            ThreadStart Thread_beginInvoke = () =>
            {
                try
                {
                    CheckUpdaterEvent(this, new CheckUpdaterEventArgs(szRet));
                }
                catch
                {
                }

            }; Dispatcher.BeginInvoke(Thread_beginInvoke);
        }
        
        
        /// <summary>
        /// Fetches, parses and sorts in turn, stopping at the first step that does not succeed.
        /// Returns NeedUpdate when entries remain, otherwise NoUpdate or the failing step's
        /// message. Called directly, it runs on the calling thread.
        /// </summary>
        public String GetXMLAndParser()
        {            
            String ret = downloadXmlDoc();
            
            if (ret != UpdaterMessage.GetUpdateSuccess) 
                return ret;
            ret = parserXml();
            if (ret != UpdaterMessage.ParserDone) 
                return ret;

            SortList();
            if (LoadList.Count > 0) 
                return UpdaterMessage.NeedUpdate;

            return UpdaterMessage.NoUpdate;
        }

        /// <summary>
        /// Starts DownloadProcess on a new worker thread and returns Downloading at once; progress
        /// and results arrive through ProgressEvent and DownloadItemEvent.
        /// </summary>
        public string DownloadItem()
        {
            beginInvokeThread = new System.Threading.Thread(DownloadProcess);
            beginInvokeThread.Start();
            return UpdaterMessage.Downloading;
        }

        /// <summary>
        /// Sets Stop so the next StatCheck tick suspends the job, aborts the worker, then raises
        /// DownloadStop on the caller's thread.
        /// </summary>
        public void StopDownload()
        {
            if (sc != null)
            {
                sc.Stop = true;
            }
            if (beginInvokeThread != null)
            {
                beginInvokeThread.Abort();
            }
            sc_ProgressEvent(null, new ProgressEventArgs(0, 0, UpdaterMessage.DownloadStop));
        }

        #endregion

        #region DeCompress Zip
        /// <summary>
        /// Extracts every entry of each ZipPath archive into one MediaUnZip folder, overwriting
        /// existing files, and points each entry's InstallerPath at a fixed setup executable there.
        /// A failure on one archive makes the result UnZipFail, but the loop continues; files from
        /// later archives overwrite same-named files from earlier ones.
        /// </summary>
        private String DeCompressZip()
        {
            String extractPath = System.Environment.GetEnvironmentVariable("APPDATA") + "\\TouchGadget\\Updater\\MediaUnZip";
            String ret = UpdaterMessage.UnZipSuccess;
            for (int i = 0; i < LoadList.Count; i++)
            {
                try
                {
                    using (ZipFile Zf = ZipFile.Read(LoadList[i].ZipPath))
                    {
                        foreach (ZipEntry e in Zf)
                        {
                            e.Extract(extractPath, ExtractExistingFileAction.OverwriteSilently);
                            LoadList[i].InstallerPath = extractPath + @"\clearfiSetup.exe";
                        }
                    }
                }
                catch
                {
                    ret = UpdaterMessage.UnZipFail;
                }
            }
            return ret;
        }
        #endregion

        #region Save and Read UpgradeList File

        /// <summary>
        /// Writes one GUID^Version^InstallerPath^ZipPath record per entry to a file named after
        /// AP_GUID; the extra "\n" adds a blank line after each record. Type and InstallFile are
        /// not stored, so reloaded entries have them empty.
        /// </summary>
        private static void SaveUpgradeListFile()
        {
            String filePath = System.Environment.GetEnvironmentVariable("APPDATA") + "\\TouchGadget\\Updater\\" + AP_GUID + "UpgradeList.txt";
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            TextWriter tw = new StreamWriter(filePath);
            foreach (var info in LoadList)
            {
                tw.WriteLine(info.GUID + "^" + info.Version + "^" + info.InstallerPath + "^" + info.ZipPath + "\n");
            }
            tw.Close();
        }

        /// <summary>
        /// Replaces LoadList with the records in the upgrade list file. Returns false, leaving the
        /// list untouched, when the file is missing, and true whenever it exists.
        /// </summary>
        private static Boolean ReadUpgradeListFile()
        {
            String filePath = System.Environment.GetEnvironmentVariable("APPDATA") + "\\TouchGadget\\Updater\\" + AP_GUID + "UpgradeList.txt";
            if (!System.IO.File.Exists(filePath))
            {
                return false;
            }
            LoadList.Clear();
            
            try
            {
                TextReader tr = new StreamReader(filePath);

                while (tr.Peek() != -1)
                {
                    try
                    {
                        string strLine = tr.ReadLine();
                        // A blank line splits into one field, so strSplit[1] throws and the inner
                        // catch skips that line.
                        string[] strSplit = strLine.Split('^');
                        Xml_Info info = new Xml_Info();
                        info.GUID = strSplit[0];
                        info.Version = strSplit[1];
                        info.InstallerPath = strSplit[2];
                        info.ZipPath = strSplit[3];
                        LoadList.Add(info);
                    }
                    catch
                    {
                    }
                }
                tr.Close();
            }
            catch
            {
            }

            return true;
        }
        #endregion

        #region Install Program
        /// <summary>
        /// Runs InstallProcess on a new worker thread.
        /// </summary>
        public void Install()
        {
            beginInvokeThread = new System.Threading.Thread(InstallProcess);
            beginInvokeThread.Start();
        }

        /// <summary>
        /// Extraction must succeed before any installer starts. The list is saved first so the
        /// InstallerPath values persist for StaticInstall and UpdateLoadList. On failure
        /// InstallEvent is raised from the worker thread.
        /// </summary>
        private void InstallProcess()
        {
            String ret = DeCompressZip();
            SaveUpgradeListFile();
            if (ret == UpdaterMessage.UnZipSuccess)
            {
                StartInstall();
                return;
            }
            InstallEvent(this, new InstallerEventArgs(true));
        }

        
        /// <summary>
        /// Launches only the first entry's installer, using its folder as the working directory.
        /// InstallEvent fires when that process exits, or at once if it cannot start.
        /// </summary>
        private void StartInstall()
        {
            foreach (var p in LoadList) 
            {
                try
                {
                    ProcessStartInfo psi = new ProcessStartInfo();
                    psi.WorkingDirectory = p.InstallerPath.Substring(0, p.InstallerPath.LastIndexOf("\\"));
                    psi.FileName = p.InstallerPath;
                    Process proc = new Process();
                    proc.StartInfo = psi;
                    proc.EnableRaisingEvents = true;
                    proc.Exited += new EventHandler(proc_Exited);
                    proc.Start();
                    break;
                }
                catch (Exception)
                {
                    InstallEvent(this, new InstallerEventArgs(true));
                    break;       
                }
            }
        }

        /// <summary>
        /// Raised when the installer process exits; it is not posted to the dispatcher.
        /// </summary>
        void proc_Exited(object sender, EventArgs e)
        {
            InstallEvent(this, new InstallerEventArgs(true));
        }

        #endregion

        #region Is Need Install
        /// <summary>
        /// Static entry point that decides the next step from the saved list without needing a
        /// control instance.
        /// </summary>
        public static string isNeedInstall()
        {
            return UpdateLoadList();
        }

        /// <summary>
        /// Reloads the saved list and drops entries for which CheckHasNew fails, saving after each
        /// removal; i-- keeps the shifted next entry from being skipped. Result: NoUpdate if no
        /// file exists, InstallFinish if nothing remains, NeedDownload if any entry lacks a
        /// ZipPath, LaunchInstall if something was removed, else NeedInstall. Example: two saved
        /// entries, the first now installed and the second already downloaded, gives LaunchInstall.
        /// </summary>
        private static string UpdateLoadList()
        {
            if (!ReadUpgradeListFile())
            {
                return UpdaterMessage.NoUpdate;
            }
            String szRet = UpdaterMessage.InstallFinish;
            bool removeItem = false;
            for (int i = 0; i < LoadList.Count; i++)
            {
                if (!CheckHasNew(LoadList[i]))
                {
                    LoadList.RemoveAt(i);
                    SaveUpgradeListFile();
                    removeItem = true;
                    i--;
                }
            }

            Boolean needDownload = false;
            if (LoadList.Count > 0)
            {
                for (int j = 0; j < LoadList.Count; j++)
                {
                    if (LoadList[j].ZipPath.Equals(""))
                    {
                        needDownload = true;
                    }
                }
                if (needDownload)
                {
                    szRet = UpdaterMessage.NeedDownload;
                }
                else if (removeItem)
                {
                    szRet = UpdaterMessage.LaunchInstall;
                }
                else
                {
                    szRet = UpdaterMessage.NeedInstall;
                }
            }


            return szRet;
        }

        public int GetLoadListCount()
        {
            if (LoadList != null)
            {
                return LoadList.Count;
            }
            else 
            {
                return 0;
            }
            
        }


        /// <summary>
        /// Works like StartInstall but reads the saved file: it launches only the first entry's
        /// installer and reports nothing, and a launch error just ends the loop.
        /// </summary>
        public static void StaticInstall()
        {
            ReadUpgradeListFile();
            foreach (var p in LoadList)
            {
                try
                {
                    ProcessStartInfo psi = new ProcessStartInfo();
                    psi.WorkingDirectory = p.InstallerPath.Substring(0, p.InstallerPath.LastIndexOf("\\"));
                    psi.FileName = p.InstallerPath;

                    Process proc = new Process();
                    proc.StartInfo = psi;
                    proc.Start();
                    break;
                }
                catch (Exception)
                {
                    break;
                }
            }

        }
        #endregion
    }
}
