/*
 * Runs FTP downloads and uploads on background threads through FluentFTP. Each public method packs
 * its work into a lambda and hands it to Start, which opens one connection, runs the lambda and
 * turns any exception into a status for the callback. Inside the lambda each network step is
 * wrapped by Step, so a fault carries the status of the step that failed. Get and Send each move
 * one file, and Send can then archive the local file through ManageFiles. Each transfer has its
 * own client and thread.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using FluentFTP;
using FluentFTP.Exceptions;
using RENVATEC.Utilities.RENVATECUtils;

namespace RENVATEC.Utilities.MMSftp
{
    /// <summary>
    /// Plain FTP transfers (over FluentFTP). Each Async method returns at once, true when the
    /// transfer has started; it runs on its own thread and ends with one call of the status
    /// callback: Complete (VerifyCheckPassed when asked to verify), or the Error status of the
    /// step that failed. The log callback gets each step: level 0 errors, 1 files, 3 the session.
    /// Remote paths use "/"; a remote or local path ending in a separator is a folder.
    /// </summary>
    public class ftp
    {
        /// <summary>Fetches one file; a local folder keeps the remote name.</summary>
        public bool AsyncGetFile(string userName, string password, string host, short port, string localPath, string remotePath, bool deleteFiles, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack, bool verify)
        {
            return Start(userName, password, host, port, transferMethod, callBack, logCallBack, verify, (client, log) =>
            {
                // For example, localPath "C:\in\" with remotePath "out\a.csv" gives remote
                // "out/a.csv" and local "C:\in\a.csv".
                var local = IsFolder(localPath) ? Path.Combine(localPath, Path.GetFileName(Remote(remotePath))) : localPath;
                Get(client, log, Remote(remotePath), local, deleteFiles, verify);
            });
        }

        /// <summary>
        /// Fetches the files that match "folder/mask" into the local folder; with
        /// recreateFolderStructure, those of the sub-folders too, into the same sub-folders.
        /// </summary>
        public bool AsyncGetMultipleFiles(string userName, string password, string host, short port, string remotePath, string localPath, bool deleteFiles, bool recreateFolderStructure, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack, bool verify)
        {
            return Start(userName, password, host, port, transferMethod, callBack, logCallBack, verify, (client, log) =>
            {
                var remote = Remote(remotePath);
                var folder = remote.Contains('/') ? remote.Substring(0, remote.LastIndexOf('/') + 1) : "";
                // Escapes the mask, then turns * into .* and ? into ., anchored and
                // case-insensitive: "*.csv" becomes ^.*\.csv$, which matches "A.CSV" but not
                // "a.csv.bak".
                var mask = new Regex("^" + Regex.Escape(remote.Substring(folder.Length)).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
                // root always ends in exactly one slash, so Substring(root.Length) below strips
                // exactly the folder prefix.
                var root = Step(ftpTransferStatus.ErrorChangingFolder, () => { if (folder != "") client.SetWorkingDirectory(folder); return client.GetWorkingDirectory().TrimEnd('/') + "/"; });
                // A recursive listing is used only with recreateFolderStructure; only files whose
                // bare name matches are kept.
                var files = Step(ftpTransferStatus.ErrorListing, () => client.GetListing(root, recreateFolderStructure ? FtpListOption.Recursive : FtpListOption.Auto))
                    .Where(f => f.Type == FtpObjectType.File && mask.IsMatch(f.Name)).ToList();
                log(1, string.Format("{0} file(s) match {1}", files.Count, remotePath));
                foreach (var file in files)
                    Get(client, log, file.FullName, Path.Combine(localPath, file.FullName.Substring(root.Length)), deleteFiles, verify);
            });
        }

        /// <summary>Sends one file; a remote folder gets the local name. archiveFiles moves the sent file to Archive\yyyyMM.</summary>
        public bool AsyncSendFile(string userName, string password, string host, short port, string localPath, string remotePath, bool archiveFiles, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack)
        {
            // After backslashes become slashes, a remote path ending in "/" gets the local file
            // name: "in\" with "C:\out\a.txt" sends to "in/a.txt".
            return Start(userName, password, host, port, transferMethod, callBack, logCallBack, false, (client, log) =>
                Send(client, log, localPath, Remote(remotePath).EndsWith("/") ? Remote(remotePath) + Path.GetFileName(localPath) : Remote(remotePath), archiveFiles, false));
        }

        /// <summary>
        /// Sends the files that match "folder\mask" into the remote folder; safeSend sends each
        /// under a temporary name and renames it once complete.
        /// </summary>
        public bool AsyncSendMultipleFiles(string userName, string password, string host, short port, string localPath, string remotePath, bool archiveFiles, bool safeSend, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack)
        {
            return Start(userName, password, host, port, transferMethod, callBack, logCallBack, false, (client, log) =>
            {
                // localPath is split into a folder and a mask: "C:\out\*.txt" lists the matching
                // files directly in C:\out only.
                var files = Directory.GetFiles(Path.GetDirectoryName(localPath), Path.GetFileName(localPath), SearchOption.TopDirectoryOnly);
                log(1, files.Length == 0 ? "No files to send" : string.Format("{0} file(s) to send", files.Length));
                // Trailing slashes are trimmed so that one slash joins folder and name; an empty
                // remote folder sends to "/name".
                var folder = Remote(remotePath).TrimEnd('/');
                foreach (var file in files)
                    Send(client, log, file, folder + "/" + Path.GetFileName(file), archiveFiles, safeSend);
            });
        }

        /// <summary>
        /// Carries the failing step's status out to the catch in Start; its message is the inner
        /// exception's message.
        /// </summary>
        class Failure : Exception
        {
            public readonly ftpTransferStatus Status;
            public Failure(ftpTransferStatus status, Exception inner) : base(inner.Message, inner) { Status = status; }
        }

        // Runs one step; a fault in it ends the transfer with the step's error status.
        static T Step<T>(ftpTransferStatus error, Func<T> action)
        {
            try { return action(); }
            catch (Exception e) when (!(e is Failure)) { throw new Failure(error, e); }
        }

        static void Step(ftpTransferStatus error, Action action) { Step(error, () => { action(); return 0; }); }

        /// <summary>
        /// A folder that does not exist yet is recognised only by a trailing separator.
        /// </summary>
        static bool IsFolder(string localPath) { return localPath.EndsWith("/") || localPath.EndsWith("\\") || Directory.Exists(localPath); }

        static string Remote(string path) { return path.Replace('\\', '/'); }

        static void Get(FtpClient client, Action<int, string> log, string remote, string local, bool delete, bool verify)
        {
            Step(ftpTransferStatus.ErrorReceiving, () =>
            {
                // GetFullPath makes a bare file name resolve against the current directory, so
                // GetDirectoryName never returns an empty folder to create.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(local)));
                // With verify the library throws when the check fails, and Step turns that into
                // ErrorReceiving; any status other than Success is also a failure.
                if (client.DownloadFile(local, remote, FtpLocalExists.Overwrite, verify ? FtpVerify.Throw : FtpVerify.None) != FtpStatus.Success)
                    throw new IOException("Download of " + remote + " failed.");
            });
            log(1, "Received " + remote + " to " + local);
            // The remote file is deleted only after the download has succeeded.
            if (delete)
                Step(ftpTransferStatus.ErrorDeleting, () => client.DeleteFile(remote));
        }

        static void Send(FtpClient client, Action<int, string> log, string local, string remote, bool archive, bool safeSend)
        {
            // With safeSend the upload goes to name.tmp, so the final name appears on the server
            // only at the rename.
            var target = safeSend ? remote + ".tmp" : remote;
            Step(ftpTransferStatus.ErrorSending, () =>
            {
                if (client.UploadFile(local, target, FtpRemoteExists.Overwrite) != FtpStatus.Success)
                    throw new IOException("Upload of " + local + " failed.");
            });
            if (safeSend)
                Step(ftpTransferStatus.ErrorRenaming, () => client.MoveFile(target, remote, FtpRemoteExists.Overwrite));
            log(1, "Sent " + local + " to " + remote);
            // The local file is archived only after the upload, and the rename if any, have
            // succeeded; its name gets a yyyyMMddHHmmss prefix.
            if (archive)
                ManageFiles.ArchiveFile(local, ManageFiles.ArchiveFolderStyle.Monthly, ManageFiles.ArchiveFileNameStyle.Timestamp);
        }

        static bool Start(string userName, string password, string host, short port, ftpDataTransferMethod transferMethod, ftpCallBack callBack, ftpLogCallBack logCallBack,
                          bool verify, Action<FtpClient, Action<int, string>> transfer)
        {
            // Lets each step log without checking for a null callback; the callback's bool result
            // is ignored.
            Action<int, string> log = (level, message) => { if (logCallBack != null) logCallBack(level, message); };
            // As a background thread, the transfer does not keep the process alive when it exits.
            new Thread(() =>
            {
                // The success status is chosen up front and is replaced only in the catch.
                var status = verify ? ftpTransferStatus.VerifyCheckPassed : ftpTransferStatus.Complete;
                try
                {
                    using (var client = new FtpClient(host, userName, password, port))
                    {
                        // One mode applies to both directions.
                        client.Config.DownloadDataType = client.Config.UploadDataType =
                            transferMethod == ftpDataTransferMethod.ASCIIMode ? FtpDataType.ASCII : FtpDataType.Binary;
                        // Connect failures are split: an authentication rejection becomes
                        // ErrorLoggingOn, anything else ErrorConnecting.
                        try { client.Connect(); }
                        catch (Exception e) { throw new Failure(e is FtpAuthenticationException ? ftpTransferStatus.ErrorLoggingOn : ftpTransferStatus.ErrorConnecting, e); }
                        log(3, string.Format("Logged in to {0}:{1} as {2}", host, port, userName));
                        transfer(client, log);
                        // Disconnect runs only on success; on a fault the using block still
                        // disposes the client.
                        client.Disconnect();
                    }
                }
                catch (Exception e)
                {
                    // An exception that Step did not wrap, such as one from Directory.GetFiles or
                    // from archiving, is reported as ErrorSending.
                    status = e is Failure ? ((Failure)e).Status : ftpTransferStatus.ErrorSending;
                    log(0, string.Format("FTP {0}: {1}", status, e.Message));
                }
                // The status callback runs on the transfer thread after the client is disposed;
                // its return value is ignored.
                if (callBack != null) callBack(status);
            }) { IsBackground = true, Name = "ftp " + host }.Start();
            return true;
        }
    }
}
