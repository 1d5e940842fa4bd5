/*
 * Runs file transfer tasks over FTP or SFTP and provides shared helpers for container lookups,
 * lock scopes and WCF service calls. An FTP instance takes all its settings in the constructor,
 * and Transfer picks a get or send, single or multiple, path. Plain FTP is handed to the ftp
 * utility's async methods, while SFTP is done here with a Rebex session whose log output goes
 * through SFTPLogWriter. The SFTP paths write under a temporary ".sftp~" name and rename
 * afterwards. IoC forwards to StructureMap's static ObjectFactory, and InternalServiceWrapper and
 * SMS both close or abort each WCF client after one call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Text.RegularExpressions;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;

using Newtonsoft.Json;

using RENVATEC.Utilities;
using RENVATEC.Utilities.MMSftp;
using RENVATEC.Utilities.RENVATECUtils;

using StructureMap;
using StructureMap.Pipeline;

using Brinofen.Common.Collections;
using Brinofen.Common.InternalServiceClient;
using Brinofen.Common.MessageNet;
using Brinofen.Configuration;
using IO = System.IO;


namespace Brinofen.Common
{
    #region Classes FTP and SFTPLogWriter

    /// <summary>
    /// One configured transfer task; the constructor resolves the date tokens in both paths once,
    /// so a long-lived instance keeps the time of its construction in its paths.
    /// </summary>
    public class FTP
    {
        /// <summary>
        /// Passed to SFTPLogWriter, where any value below 3 leaves the Rebex log level at Error.
        /// </summary>
        const Int32 LOGLEVELDEBUG = 2;
        /// <summary>
        /// Suffix for files in flight: an upload goes to the remote name plus this suffix and a
        /// download to the local name plus this suffix, each renamed or moved when complete.
        /// </summary>
        const string TEMPSFTPEXTENSION = ".sftp~";

        string _name;
        string _userName;
        string _password;
        string _address;
        Int16 _port;

        string _localPath;
        string _remotePath;

        Boolean _deleteFiles;
        Boolean _archiveFiles;
        Boolean _recreateFolderStructure;
        Boolean _safeSend;

        ftpTransferType _transferType;
        ftpDataTransferMethod _dataTransferMethod;

        Boolean _useSftp;
        string _sftpCertificatePath;

        ftpCallBack _ftpCallBack;
        ftpLogCallBack _ftpLogCalBack;

        public FTP(string Name, string UserName, string Password, 
                    string Address, Int16 Port, 
                    string LocalPath, string RemotePath, 
                    bool DeleteFiles, bool ArchiveFiles,  bool RecreateFolderStructure,
                    bool SafeSend, 
                    ftpTransferType TransferType, ftpDataTransferMethod DataTransferMethod, 
                    bool UseSFTP, string SFTPCertificatePath, 
                    ftpCallBack FTPCallBack = null, ftpLogCallBack FTPLogCallBack = null,
                    OnSetStatusMessage SetStatusMessage = null)
        {
            _name = Name;
            _userName = UserName;
            _password = Password;
            _address = Address;
            _port = Port;

            _localPath = ResolveFileName(LocalPath);
            _remotePath = ResolveFileName(RemotePath);

            _deleteFiles = DeleteFiles;
            _archiveFiles = ArchiveFiles;
            _recreateFolderStructure = RecreateFolderStructure;
            _safeSend = SafeSend;

            _transferType = TransferType;
            _dataTransferMethod = DataTransferMethod;

            _useSftp = UseSFTP;
            _sftpCertificatePath = SFTPCertificatePath;

            _ftpCallBack = FTPCallBack;
            _ftpLogCalBack = FTPLogCallBack;

            _setStatusMessage = SetStatusMessage;
        }

        public void Transfer()
        {
            // Transfer types not listed here fall through and do nothing.
            switch (_transferType)
            {
                case ftpTransferType.GetFile:
                    GetFile();
                    break;
                case ftpTransferType.GetMultipleFiles:
                    GetMultipleFiles();
                    break;
                case ftpTransferType.SendFile:
                    SendFile();
                    break;
                case ftpTransferType.SendMultipleFile:
                    SendMultipleFiles();
                    break;
            }
        }

        void ConnectSFTP(Rebex.Net.Sftp sftp)
        {
            sftp.LogWriter = new SFTPLogWriter(this._name, LOGLEVELDEBUG);
            // Attached before Connect because the host key is presented during the connection.
            sftp.FingerprintCheck += CheckFingerprint;
            sftp.Connect(_address, _port);

            // With no certificate path, the password is the login password; otherwise it is used
            // as the passphrase that opens the private key file.
            if (String.IsNullOrEmpty(_sftpCertificatePath))
            {
                sftp.Login(_userName, _password);
            }
            else
            {
                var privateKey = new Rebex.Net.SshPrivateKey(_sftpCertificatePath, _password);
                sftp.Login(_userName, privateKey);
            }

            // Set after login; only BinaryMode gives binary, and any other method gives ASCII.
            sftp.TransferType = (_dataTransferMethod == ftpDataTransferMethod.BinaryMode ? Rebex.Net.SftpTransferType.Binary : Rebex.Net.SftpTransferType.Ascii);
        }

        // The host key a server presents first is kept in sftp_known_hosts beside the program; a
        // server that later presents another key is refused before the login is sent.
        void CheckFingerprint(object sender, Rebex.Net.SshFingerprintEventArgs e)
        {
            var knownHosts = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sftp_known_hosts");
            var host = _address + ":" + _port + " ";
            var known = File.Exists(knownHosts) ? File.ReadAllLines(knownHosts).FirstOrDefault(l => l.StartsWith(host)) : null;
            if (known == null)
                File.AppendAllText(knownHosts, host + e.Fingerprint + Environment.NewLine);
            e.Accept = known == null || known == host + e.Fingerprint;
        }

        void DisconnectSFTP(Rebex.Net.Sftp sftp)
        {
            // Only a connected session is disconnected; the using blocks around the callers still
            // dispose the session if a transfer throws before this is reached.
            if (sftp != null && sftp.State == Rebex.Net.SftpState.Connected)
            {
                sftp.Disconnect();
            }
        }

        void GetFile()
        {
            if (!_useSftp)
            {
                var ftpUtility = new ftp();
                ftpUtility.AsyncGetFile(_userName, _password, _address, _port, _localPath, _remotePath, _deleteFiles, _dataTransferMethod, _ftpCallBack, _ftpLogCalBack, false);
            }
            else
            {
                using (var sftp = new Rebex.Net.Sftp())
                {
                    ConnectSFTP(sftp);
                    GetSFTPFile(sftp, _remotePath, _localPath);
                    DisconnectSFTP(sftp);
                }
            }
        }

        void GetSFTPFile(Rebex.Net.Sftp sftp, string remotePath, string localPath)
        {
            // A lone file is numbered 1 of 1, which leaves the "(n of m)" part out of the status
            // text.
            GetSFTPFile(sftp, remotePath, localPath, 1, 1);
        }

        void GetSFTPFile(Rebex.Net.Sftp sftp, string remotePath, string localPath, int fileNumber, int totalFiles)
        {
            // Remote paths use forward slashes whatever separator the configured path or
            // Path.Combine gave.
            remotePath = remotePath.Replace(@"\", "/");

            // A name listed under its temp suffix is mapped back to the base name, e.g.
            // "in/a.csv.sftp~" becomes "in/a.csv", so the temp name is rebuilt below like any
            // other file's.
            if (remotePath.EndsWith(TEMPSFTPEXTENSION))
            {
                remotePath = remotePath.Remove(remotePath.Length - TEMPSFTPEXTENSION.Length);
            }

            // For file 2 of 5 this gives "Getting (2 of 5) in/a.csv".
            SetStatusMsg(String.Format("Getting {0}{1}",
                                       (totalFiles > 1 ? string.Format("({0} of {1}) ", fileNumber, totalFiles) : ""),
                                       remotePath));


            var localDirectory = IO.Path.GetDirectoryName(localPath);
            var remoteFileName = IO.Path.GetFileName(remotePath);
            var localFileName = IO.Path.GetFileName(localPath);

            // A local path ending in a separator has no file name, so the remote name is used,
            // e.g. "C:\in\" with "out/a.csv" gives "C:\in\a.csv" and the temp file
            // "C:\in\a.csv.sftp~".
            if (String.IsNullOrEmpty(localFileName))
            {
                localFileName = remoteFileName;
            }

            var localTempFileName = IO.Path.Combine(localDirectory, localFileName + TEMPSFTPEXTENSION);
            var remoteTempFileName = remotePath + TEMPSFTPEXTENSION;
            localPath = IO.Path.Combine(localDirectory, localFileName);


            var getFilename = remotePath;

            //Rename File Prior to getting and deleting
            if (_deleteFiles)
            {
                // A temp file already present is one left by an earlier interrupted run, so it is
                // fetched as it is instead of renaming the original.
                if (!sftp.FileExists(remoteTempFileName))
                {
                    sftp.Rename(remotePath, remotePath + TEMPSFTPEXTENSION);
                }

                // With deletion on, the download always reads from the temp name, so the renamed
                // file is the one fetched and later deleted.
                getFilename = remoteTempFileName;
            }

            //Ensure the directory structure exists either in the local path or in the archive directories
            IO.Directory.CreateDirectory(localDirectory);

            //Delete Existing Local Temp File (as user may have attempted transer before and failed)
            if (IO.File.Exists(localTempFileName))
            {
                IO.File.Delete(localTempFileName);
            }

            //Log that file already exists.
            if (IO.File.Exists(localPath))
            {
                // This return comes after the rename above, so with deletion on the remote file
                // stays under its temp name and is listed again by the next multiple get.
                MxLogger.LogMessage(MxLogger.LogCategory.Error, MxLogger.EventId.WindowsServiceTask, MxLogger.LogPriority.CaptureDebug, TraceEventType.Error,
                                    string.Format("SFTP: {0}", this._name), null,
                                    "The local file [{0}] already exists.  Skipping file.", localPath);
                return;
            }

            //Perform Get
            sftp.GetFile(getFilename, localTempFileName);
            // The final local name appears only once the download is complete; the existence check
            // above keeps the move from meeting a file of that name.
            IO.File.Move(localTempFileName, localPath);

            if (_deleteFiles)
            {
                // The remote file is removed only after the local move, so a failed download
                // leaves it on the server.
                sftp.DeleteFile(getFilename);
            }
        }

        void GetMultipleFiles()
        {
            if (!_useSftp)
            {
                var ftpUtility = new ftp();
                ftpUtility.AsyncGetMultipleFiles(_userName, _password, _address, _port, _remotePath, _localPath, _deleteFiles, _recreateFolderStructure, _dataTransferMethod, _ftpCallBack, _ftpLogCalBack, false);
            }
            else
            {
                var remoteFileWildCard = IO.Path.GetDirectoryName(_remotePath);
                string statusText = null;

                // Only the file name part may hold wildcards.
                if (remoteFileWildCard.Contains("*") ||
                    remoteFileWildCard.Contains("?"))
                {
                    statusText = "Error: Wilcard directories are not supported";
                    SetStatusMsg(statusText);
                    throw new Exception(String.Format("SFTP Task: {0} - {1}", this._name, statusText));
                }

                // The local path must be a directory ending in a backslash, since each file's name
                // comes from the remote name in GetSFTPFile.
                if (!this._localPath.EndsWith(@"\") ||
                    this._localPath.Contains("*") ||
                    this._localPath.Contains("?"))
                {
                    statusText = "Error: For a \"Get Multiple\", only a local directory may be specified.  Ensure that the local path ends with a backslash.";
                    SetStatusMsg(statusText);
                    throw new Exception(String.Format("SFTP Task: {0} - {1}", this._name, statusText));
                }

                using (var sftp = new Rebex.Net.Sftp())
                {
                    ConnectSFTP(sftp);

                    // The remote path is passed as the listing pattern, and only entries that are
                    // files are kept.
                    var sftpItemCollection = sftp.GetList(_remotePath);

                    var remoteFileCollection = new List<String>();

                    foreach (var remoteItem in sftpItemCollection)
                    {
                        if (remoteItem.IsFile)
                            remoteFileCollection.Add(remoteItem.Name);
                    }

                    if (_deleteFiles)
                    {
                        // With deletion on, files left under the temp name by an interrupted run
                        // are also listed, e.g. "*.csv" also lists "*.csv.sftp~", so they are
                        // picked up again, once where the pattern (e.g. "*") already listed them.
                        var sftpDeleteItemCollection = sftp.GetList(_remotePath + TEMPSFTPEXTENSION);

                        foreach (var remoteDeleteItem in sftpDeleteItemCollection)
                        {
                            // The Contains check keeps a name listed by both patterns from being
                            // fetched twice.
                            if (remoteDeleteItem.IsFile && !remoteFileCollection.Contains(remoteDeleteItem.Name))
                                remoteFileCollection.Add(remoteDeleteItem.Name);
                        }
                    }

                    // Running file number for the status text, counted against the combined list.
                    int x = 1;
                    foreach (var fileName in remoteFileCollection)
                    {
                        GetSFTPFile(sftp, IO.Path.Combine(remoteFileWildCard, fileName), _localPath, x, remoteFileCollection.Count);
                        x++;
                    }

                    DisconnectSFTP(sftp);
                }
            }
        }

        void SendFile()
        {
            if (!_useSftp)
            {
                var ftpUtility = new ftp();

                ftpUtility.AsyncSendFile(_userName, _password, _address, _port, _localPath, _remotePath, _archiveFiles, _dataTransferMethod, _ftpCallBack, _ftpLogCalBack);
            }
            else
            {
                //Send SFTP Task.

                if (IO.File.Exists(_localPath))
                {
                    using (var sftp = new Rebex.Net.Sftp())
                    {
                        ConnectSFTP(sftp);
                        SendSFTPFile(sftp, _localPath, _remotePath);
                        DisconnectSFTP(sftp);
                    }
                }
            }
        }

        void SendSFTPFile(Rebex.Net.Sftp sftp, string localPath, string remotePath)
        {
            SendSFTPFile(sftp, localPath, remotePath, 1, 1);
        }

        void SendSFTPFile(Rebex.Net.Sftp sftp, string localPath, string remotePath, int fileNumber, int totalFiles)
        {
            SetStatusMsg(String.Format("Sending {0}{1}",
                                       (totalFiles > 1 ? string.Format("({0} of {1}) ", fileNumber, totalFiles) : ""),
                                       localPath));

            var localFileName = IO.Path.GetFileName(localPath);
            var remoteFileName = IO.Path.GetFileName(remotePath);

            // A remote path ending in a separator takes the local file name, e.g. "out/" with
            // "C:\data\a.csv" gives "out/a.csv".
            if (String.IsNullOrEmpty(remoteFileName))
            {
                remotePath = IO.Path.Combine(remotePath, localFileName);
            }

            remotePath = remotePath.Replace(@"\", "/");
            var remoteFilenameNew = remotePath + TEMPSFTPEXTENSION;

            //Delete remote file if it already exists
            if (sftp.FileExists(remotePath))
                sftp.DeleteFile(remotePath);

            //Delete remote temp file (may have never deleted due to error) if it exists
            if (sftp.FileExists(remoteFilenameNew))
                sftp.DeleteFile(remoteFilenameNew);

            sftp.PutFile(localPath, remoteFilenameNew); //Put remote temporary file

            // The remote name appears only once the whole upload is done.
            sftp.Rename(remoteFilenameNew, remotePath);

            if (_archiveFiles)
            {
                // Archiving runs only after the rename succeeded, so a failed send leaves the
                // local file where it was.
                ManageFiles.ArchiveFile(localPath, ManageFiles.ArchiveFolderStyle.Monthly, ManageFiles.ArchiveFileNameStyle.Timestamp);
            }
        }

        void SendMultipleFiles()
        {
            if (!_useSftp)
            {
                var ftpUtility = new ftp();

                // _safeSend is used only on this plain FTP path.
                ftpUtility.AsyncSendMultipleFiles(_userName, _password, _address, _port, _localPath, _remotePath, _archiveFiles, _safeSend, _dataTransferMethod, _ftpCallBack, _ftpLogCalBack);
            }
            else
            {
                //Send SFTP Task.

                var localFileWildCard = IO.Path.GetDirectoryName(_localPath);
                // The local path is split into directory and pattern, e.g. "C:\out\*.csv" gives
                // "C:\out" and "*.csv".
                var localFileSearchPattern = IO.Path.GetFileName(_localPath);
                string statusText = null;

                if (localFileWildCard.Contains("*") ||
                    localFileWildCard.Contains("?"))
                {
                    statusText = "Error: Wilcard directories are not supported";
                    SetStatusMsg(statusText);
                    throw new Exception(String.Format("SFTP Task: {0} - {1}", this._name, statusText));
                }

                // A remote directory is required, ending in either separator, since SendSFTPFile
                // appends each local file name to it.
                if (!(this._remotePath.EndsWith(@"\") || this._remotePath.EndsWith("/")) ||
                    this._remotePath.Contains("*") ||
                    this._remotePath.Contains("?"))
                {
                    statusText = "Error: For a \"Send Multiple\", only a remote directory may be specified.  Ensure that the remote path ends with a backslash.";
                    SetStatusMsg(statusText);
                    throw new Exception(String.Format("SFTP Task: {0} - {1}", this._name, statusText));
                }

                string[] localFileCollection;

                // Only the top directory is searched; subfolders are not sent.
                localFileCollection = IO.Directory.GetFiles(localFileWildCard, localFileSearchPattern, IO.SearchOption.TopDirectoryOnly);

                // The SFTP connection is opened only when at least one file matched.
                if (localFileCollection.Length > 0)
                {
                    using (var sftp = new Rebex.Net.Sftp())
                    {
                        ConnectSFTP(sftp);

                        int x = 1;
                        foreach (var localPath in localFileCollection)
                        {
                            SendSFTPFile(sftp, localPath, _remotePath, x, localFileCollection.Length);
                            x++;
                        }

                        DisconnectSFTP(sftp);
                    }
                }
                else
                {
                    SetStatusMsg("No files to send");
                }
            }
        }

        string ResolveFileName(string fileName)
        {
            // DateTime.Now is read once so every token comes from the same instant.
            DateTime now = DateTime.Now;

            // Tokens match regardless of case; the year is not padded, while the other parts are
            // padded to two digits, e.g. month 3 gives "03" and minute 7 gives "07".
            fileName = Regex.Replace(fileName, "<yyyy>", now.Year.ToString(), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<mm>", now.Month.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<dd>", now.Day.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<hh>", now.Hour.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<min>", now.Minute.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);
            fileName = Regex.Replace(fileName, "<ss>", now.Second.ToString().PadLeft(2, '0'), RegexOptions.IgnoreCase);

            return fileName;
        }

        #region Set Status Message

        public delegate void OnSetStatusMessage(string message);

        /// <summary>
        /// Optional; when no handler was given, status messages are dropped.
        /// </summary>
        OnSetStatusMessage _setStatusMessage;

        void SetStatusMsg(string msg)
        {
            if (_setStatusMessage != null)
            {
                _setStatusMessage(msg);
            }
        }

        #endregion
    }

    /// <summary>
    /// Adapts Rebex's log callbacks to MxLogger, tagging each entry with the transfer task's name.
    /// </summary>
    public class SFTPLogWriter : Rebex.ILogWriter
    {
        string _ftpTaskName;

        public SFTPLogWriter(string ftpTaskName, int logDebugLevel)
        {
            _ftpTaskName = ftpTaskName;

            // Thresholds from the debug level: 10 and up gives Verbose, 5 to 9 Debug, 3 and 4
            // Info, and below 3 the Error default stays.
            if (logDebugLevel >= 10)
            {
                _level = Rebex.LogLevel.Verbose;
            }
            else if (logDebugLevel >= 5)
            {
                _level = Rebex.LogLevel.Debug;
            }
            else if (logDebugLevel >= 3)
            {
                _level = Rebex.LogLevel.Info;
            }
        }

        #region ILogWriter Members

        Rebex.LogLevel _level = Rebex.LogLevel.Error;
        public Rebex.LogLevel Level
        {
            get
            {
                return this._level;
            }
            set
            {
                this._level = value;
            }
        }

        public void Write(Rebex.LogLevel level, Type objectType, int objectId, string area, string message)
        {
            // Messages below the current level are dropped by comparing the enum values as
            // integers.
            if ((int)level < (int)Level)
            {
                return;
            }

            // Every entry starts as Error; Debug adds Verbose, Error is kept as it is, and any
            // other level adds Information.
            TraceEventType tet = TraceEventType.Error;
            if (level == Rebex.LogLevel.Debug)
            {
                tet |= TraceEventType.Verbose;
            }
            else if (level == Rebex.LogLevel.Error)
            {
                //Level is correct
            }
            else
            {
                tet |= TraceEventType.Information;
            }

            MxLogger.LogMessage(MxLogger.LogCategory.Error, MxLogger.EventId.WindowsServiceTask, MxLogger.LogPriority.CaptureDebug, tet,
                                string.Format("SFTP: {0}", this._ftpTaskName), null,
                                "{0}", message);
        }

        /// <summary>
        /// The data buffer and its range are ignored; only the text message is logged.
        /// </summary>
        public void Write(Rebex.LogLevel level, Type objectType, int objectId, string area, string message, byte[] buffer, int offset, int length)
        {
            // Pass through to the above routines - assume it handles everything.
            this.Write(level, objectType, objectId, area, message);
        }

        #endregion
    }

    #endregion

    /// <summary>
    /// Static gateway to StructureMap's ObjectFactory, so all callers share one global container.
    /// </summary>
    public static class IoC
    {
        public static T Resolve<T>(params object[] args)
        {
            var eArgs = new ExplicitArguments();
            // Each argument is keyed by its runtime type, so a null argument throws on GetType.
            args.ToList().ForEach(x => eArgs.Set(x.GetType(), x));
            return ObjectFactory.GetInstance<T>(eArgs);
        }

        /// <summary>
        /// Keys the arguments by the given types, so an argument can be matched to an interface or
        /// base type instead of its runtime type.
        /// </summary>
        public static T Resolve<T>(Dictionary<Type, object> args)
        {
            var eArgs = new ExplicitArguments();
            args.ToList().ForEach(x => eArgs.Set(x.Key, x.Value));
            return ObjectFactory.GetInstance<T>(eArgs);
        }

        public static T Resolve<T>()
        {
            return ObjectFactory.GetInstance<T>();
        }

        public static IList<T> ResolveAll<T>()
        {
            return ObjectFactory.GetAllInstances<T>();
        }

        public static void ReleaseAndDisposeAllHttpScopedObjects()
        {
            ObjectFactory.ReleaseAndDisposeAllHttpScopedObjects();
        }

        public static T ResolveByName<T>(string className)
        {
            // TryGetInstance returns the default instead of throwing when nothing is registered
            // under the name.
            return ObjectFactory.TryGetInstance<T>(className);
        }

        public static T ResolveOrNull<T>()
        {
            return ObjectFactory.TryGetInstance<T>();
        }

        public static object GetObjectFromType(Type objectType)
        {
            return ObjectFactory.GetInstance(objectType);
        }

        public static void InjectDependencies(object target)
        {
            ObjectFactory.BuildUp(target);
        }

        internal static void Register<T>(T instance)
        {
            ObjectFactory.Inject<T>(instance);
        }

        internal static void RegisterNamedInstance<T>(T instance, string name)
        {
            // Adds a named instance alongside existing ones, so ResolveByName can find it while
            // the default stays unchanged.
            ObjectFactory.Configure(x => x.For<T>().Add(instance).Named(name));
        }

        internal static void EjectAll<T>()
        {
            ObjectFactory.EjectAllInstancesOf<T>();
        }

        internal static void Reset()
        {
            ObjectFactory.ResetDefaults();
        }
    }

    /// <summary>
    /// Base for the lock scopes: each subclass takes its lock in the constructor and releases it in
    /// Dispose, so a using block holds the lock for exactly its body.
    /// </summary>
    public abstract class BaseLock : IDisposable
    {
        public BaseLock(ReaderWriterLockSlim locks)
        {
            this._locks = locks;
        }

        protected ReaderWriterLockSlim _locks;

        #region IDisposable Members

        public abstract void Dispose();

        #endregion
    }

    public class ReadLock : BaseLock
    {
        public ReadLock(ReaderWriterLockSlim locks)
            : base(locks)
        {
            // Acquired through Locks.GetReadLock and released through the matching call in
            // Dispose.
            Locks.GetReadLock(this._locks);
        }

        #region IDisposable Members

        public override void Dispose()
        {
            Locks.ReleaseReadLock(this._locks);
        }

        #endregion
    }

    public class ReadOnlyLock : BaseLock
    {
        public ReadOnlyLock(ReaderWriterLockSlim locks)
            : base(locks)
        {
            // Acquired through Locks.GetReadOnlyLock; Dispose must use the matching release, not
            // the read or write one.
            Locks.GetReadOnlyLock(this._locks);
        }

        #region IDisposable Members

        public override void Dispose()
        {
            Locks.ReleaseReadOnlyLock(this._locks);
        }

        #endregion
    }

    public class WriteLock : BaseLock
    {
        public WriteLock(ReaderWriterLockSlim locks)
            : base(locks)
        {
            // Acquired through Locks.GetWriteLock and released through Locks.ReleaseWriteLock in
            // Dispose.
            Locks.GetWriteLock(this._locks);
        }

        #region IDisposable Members

        public override void Dispose()
        {
            Locks.ReleaseWriteLock(this._locks);
        }

        #endregion
    }

    public class InternalServiceWrapper
    {
        /// <summary>
        /// Re-split on every read, so a comma-separated setting gives one entry per server and a
        /// setting without commas gives one.
        /// </summary>
        private static List<string> ServiceBaseUrls { get { return MxAppSettings.InternalServiceBaseUrl.Split(',').ToList(); } }

        public InternalServiceWrapper()
        {
             
        }
         
        private static List<InternalServiceClient.InternalServiceClient> CreateInternalClients()
        {
            var collection = new List<InternalServiceClient.InternalServiceClient>();
            foreach (var serviceBaseUrl in ServiceBaseUrls)
            {
                // Each base URL gets the fixed service path appended to it.
                var endpoint = serviceBaseUrl + "/Brinofen.EnterpriseServices/Internal/InternalService.svc";

                // Sends, opens and closes time out after one minute and replies after ten;
                // messages are text, UTF-8 and fully buffered, with no transport or message
                // security.
                var binding = new BasicHttpBinding
                {
                    SendTimeout = TimeSpan.FromMinutes(1),
                    OpenTimeout = TimeSpan.FromMinutes(1),
                    CloseTimeout = TimeSpan.FromMinutes(1),
                    ReceiveTimeout = TimeSpan.FromMinutes(10),
                    AllowCookies = false,
                    BypassProxyOnLocal = false,
                    HostNameComparisonMode = HostNameComparisonMode.StrongWildcard,
                    MessageEncoding = WSMessageEncoding.Text,
                    TextEncoding = Encoding.UTF8,
                    TransferMode = TransferMode.Buffered,
                    UseDefaultWebProxy = true,
                };
                binding.Security.Mode = BasicHttpSecurityMode.None;

                collection.Add(new InternalServiceClient.InternalServiceClient(binding, new EndpointAddress(endpoint)));
            }

            return collection;
        }
         
        public bool PingServer()
        {
            var server = "Unknown";
            // server holds the last address tried, so when every call fails the log names that
            // one; the result is true if any server answered, since only successful calls set it.
            if (!InternalServiceCall(proxy => { server = proxy.Endpoint.ListenUri.ToString(); var result = proxy.Ping(); MxLogger.LogInformationToTrace("Server Comms established {0} local time {1} Server time {2}", proxy.Endpoint.ListenUri, DateTime.Now, result.ServerTime); return true; }))
            {
                MxLogger.LogErrorToTrace("Cannot connect {0} ", server);
                return false;
            }
            return true;
        } 

        public ServiceResponse ClearCache()
        {
            // The response is the one from the last server that succeeded, or the default if none
            // did.
            return InternalServiceCall(proxy => proxy.ClearCache());
        }

        private TResult InternalServiceCall<TResult>(Func<InternalServiceClient.InternalServiceClient, TResult> action)
        {
            TResult result = default(TResult);
            // Every server is called in turn; a failure is logged and the loop goes on. The value
            // returned is from the last server whose call succeeded, or the default if all failed.
            // Each call gets new clients, since ProxyCall closes a client after its call.
            foreach(var _client in CreateInternalClients()) 
            {
                try 
                {
                    result = ServiceUtility.ProxyCall<InternalServiceClient.InternalServiceClient, TResult, IInternalService>(_client, action, null, null);
                }
                catch (Exception x)
                {
                    MxLogger.LogErrorToTrace("Exception when calling InternalService {0} {1}", action, x);
                }
            }

            return result;
        }
    }

    public class ServiceUtility
    {
        /// <summary>
        /// The new() constraint lets these overloads build the client from its default
        /// configuration.
        /// </summary>
        public static TResult ProxyCall<TService, TResult, TInterface>(Func<TService, TResult> action) where TService : ClientBase<TInterface>, ICommunicationObject, IDisposable, new() where TInterface : class
        {
            return ProxyCall<TService, TResult, TInterface>(new TService(), action, null, null);
        }

        public static TResult ProxyCall<TService, TResult, TInterface>(Func<TService, TResult> action, string userName, string password) where TService : ClientBase<TInterface>, ICommunicationObject, IDisposable, new() where TInterface : class
        {
            return ProxyCall<TService, TResult, TInterface>(new TService(), action, userName, password);
        }

        [SuppressMessage("Microsoft.Usage", "CA2200:RethrowToPreserveStackDetails", Justification = "Stack trace needs to be reset for gateway")]
        public static TResult ProxyCall<TService, TResult, TInterface>(TService service, Func<TService, TResult> action, string userName, string password) where TService : ClientBase<TInterface>, ICommunicationObject, IDisposable, new() where TInterface : class
        {
            // Credentials are set only when both user name and password are non-empty; otherwise
            // the client keeps whatever it had.
            if (!string.IsNullOrEmpty(userName) && !string.IsNullOrEmpty(password))
            {
                service.ClientCredentials.UserName.UserName = userName;
                service.ClientCredentials.UserName.Password = password;
            }

            var result = default(TResult);
            bool complete = false;
            try
            {
                result = action(service);

                // A faulted channel is not closed; complete stays false and the finally block
                // aborts it instead.
                if (service.State != CommunicationState.Faulted)
                {
                    service.Close();
                    complete = true;
                }
            }
            finally
            {
                // Also reached when action throws: the client is aborted and the exception goes on
                // to the caller.
                if (!complete)
                {
                    service.Abort();
                }
            }

            return result;
        }
    }

    public class SMS
    {
        public static string SendSms(string message, string recipient)
        {
            // Returns the string result of the lodge call, or null if a handled exception was
            // swallowed.
            return MessageNetServiceCall(proxy => proxy.LodgeSMSMessage(MxAppSettings.SMSUser, MxAppSettings.SMSPassword, recipient, message));
        }

        public static void SendSms(string message, IEnumerable<string> recipients)
        {
            // Recipients are joined into one string by CollectionUtility and sent in a single
            // call; that call's result is discarded.
            var delimitedString = CollectionUtility.CreateDelimitedString(recipients);
            SendSms(message, delimitedString);
        }

          private static TResult MessageNetServiceCall<TResult>(Func<LodgeSoapClient, TResult> action)
        {
            var proxy = CreateWebServiceInstance();

            TResult result = default(TResult);
            bool complete = false;
            try
            {   
                result = action(proxy); 

                if (proxy.State != CommunicationState.Faulted)
                {
                    proxy.Close();
                    complete = true;
                }
            }
            catch (Exception ex)
            {
                // The Enterprise Library "Service Policy" decides the outcome: when it asks for a
                // rethrow the original exception goes on, otherwise it is swallowed and the
                // default result is returned.
                if (Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.ExceptionPolicy.HandleException(ex, "Service Policy"))
                {
                    throw;
                }
            }
            finally
            {
                // Reached on a faulted channel or any exception, so each client is either closed
                // or aborted.
                if (!complete)
                {
                    proxy.Abort();
                }
            }

            return result;
        }

          private static LodgeSoapClient CreateWebServiceInstance()
        {
            var binding = new BasicHttpBinding
            {
                SendTimeout = TimeSpan.FromMinutes(1),
                OpenTimeout = TimeSpan.FromMinutes(1),
                CloseTimeout = TimeSpan.FromMinutes(1),
                ReceiveTimeout = TimeSpan.FromMinutes(10),
                AllowCookies = false,
                BypassProxyOnLocal = false,
                HostNameComparisonMode = HostNameComparisonMode.StrongWildcard,
                MessageEncoding = WSMessageEncoding.Text,
                TextEncoding = Encoding.UTF8,
                TransferMode = TransferMode.Buffered,
                UseDefaultWebProxy = true,
            };
            // The address comes from the MessageNetLodgeUrl setting; an https address is sent with
            // transport security (HTTPS).
            var address = new EndpointAddress(MxAppSettings.GetStringValue("MessageNetLodgeUrl", "https://www.messagenet.com.au/dotnet/lodge.asmx"));
            // Any other scheme, such as plain http, is sent without security.
            binding.Security.Mode = address.Uri.Scheme == Uri.UriSchemeHttps ? BasicHttpSecurityMode.Transport : BasicHttpSecurityMode.None;

            var proxy = new LodgeSoapClient(binding, address);

            return proxy;
        }
    }
}
