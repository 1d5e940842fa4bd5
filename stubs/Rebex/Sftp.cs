// Stands in for Rebex's SFTP client (Rebex.Net.Sftp and the types it takes), handing on to
// SSH.NET's SftpClient. SSH.NET opens the session and logs in as one step, so Connect only
// records the server and Login does both.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Renci.SshNet;
using Renci.SshNet.Common;

namespace Rebex.Net
{
    public enum SftpState { Disconnected, Connected }

    // Ascii sends lines ending in LF and stores fetched lines with the local line end.
    public enum SftpTransferType { Binary, Ascii }

    public class SshPrivateKey
    {
        internal readonly PrivateKeyFile Key;
        public SshPrivateKey(string path, string password) { Key = new PrivateKeyFile(path, password); }
    }

    public class SftpItem
    {
        internal SftpItem(string name, bool isFile) { Name = name; IsFile = isFile; }
        public string Name { get; private set; }
        public bool IsFile { get; private set; }
    }

    // The server's host key ("<algorithm> <SHA-256 in base64>"); the session goes on only when
    // Accept stays true.
    public class SshFingerprintEventArgs : EventArgs
    {
        internal SshFingerprintEventArgs(string fingerprint) { Fingerprint = fingerprint; Accept = true; }
        public string Fingerprint { get; private set; }
        public bool Accept { get; set; }
    }

    public class Sftp : IDisposable
    {
        string _host;
        int _port;
        SftpClient _client;

        public ILogWriter LogWriter { get; set; }
        public SftpTransferType TransferType { get; set; }
        public event EventHandler<SshFingerprintEventArgs> FingerprintCheck;
        /// <summary>
        /// State reads Connected only after Login has opened the SSH.NET session, because Connect
        /// makes no connection here; in Rebex, Connect itself connects to the server.
        /// </summary>
        public SftpState State { get { return _client != null && _client.IsConnected ? SftpState.Connected : SftpState.Disconnected; } }

        public void Connect(string serverName, int serverPort)
        {
            _host = serverName;
            _port = serverPort;
            Log(LogLevel.Info, string.Format("Connecting to {0}:{1}.", serverName, serverPort));
        }

        public void Login(string userName, string password) { Login(new PasswordAuthenticationMethod(userName, password)); }
        public void Login(string userName, SshPrivateKey privateKey) { Login(new PrivateKeyAuthenticationMethod(userName, privateKey.Key)); }

        void Login(AuthenticationMethod method)
        {
            Run("Login", () =>
            {
                if (_host == null) throw new InvalidOperationException("Connect was not called.");
                Dispose();
                _client = new SftpClient(new ConnectionInfo(_host, _port, method.Username, method));
                _client.HostKeyReceived += (sender, e) =>
                {
                    var check = new SshFingerprintEventArgs(e.HostKeyName + " " + e.FingerPrintSHA256);
                    if (FingerprintCheck != null) FingerprintCheck(this, check);
                    e.CanTrust = check.Accept;
                };
                _client.Connect();
            });
            Log(LogLevel.Info, string.Format("Logged in to {0}:{1} as {2}.", _host, _port, method.Username));
        }

        public void Disconnect()
        {
            Run("Disconnect", () => Client.Disconnect());
            Log(LogLevel.Info, "Disconnected.");
        }

        public bool FileExists(string remotePath)
        {
            return Run("FileExists " + remotePath, () =>
            {
                try { return Client.GetAttributes(remotePath).IsRegularFile; }
                catch (SftpPathNotFoundException) { return false; }
            });
        }

        public void Rename(string fromPath, string toPath) { Run("Rename " + fromPath + " to " + toPath, () => Client.RenameFile(fromPath, toPath)); }

        public void DeleteFile(string remotePath) { Run("Delete " + remotePath, () => Client.DeleteFile(remotePath)); }

        public void GetFile(string remotePath, string localPath)
        {
            Run("Download of " + remotePath, () =>
            {
                if (TransferType == SftpTransferType.Binary)
                {
                    using (var file = File.Create(localPath)) Client.DownloadFile(remotePath, file);
                    return;
                }
                var data = new MemoryStream();
                Client.DownloadFile(remotePath, data);
                File.WriteAllBytes(localPath, Lines(data.ToArray(), Environment.NewLine));
            });
            Log(LogLevel.Info, string.Format("Downloaded {0} to {1}.", remotePath, localPath));
        }

        public void PutFile(string localPath, string remotePath)
        {
            Run("Upload of " + localPath, () =>
            {
                if (TransferType == SftpTransferType.Binary)
                {
                    using (var file = File.OpenRead(localPath)) Client.UploadFile(file, remotePath);
                    return;
                }
                Client.UploadFile(new MemoryStream(Lines(File.ReadAllBytes(localPath), "\n")), remotePath);
            });
            Log(LogLevel.Info, string.Format("Uploaded {0} to {1}.", localPath, remotePath));
        }

        // "dir/mask": the items of dir whose names match mask, where * is any run of characters
        // and ? one character (case ignored, as on Windows); no dir means the login directory.
        public List<SftpItem> GetList(string remotePath)
        {
            var path = remotePath.Replace('\\', '/');
            var slash = path.LastIndexOf('/');
            var directory = slash < 0 ? "." : slash == 0 ? "/" : path.Substring(0, slash);
            var mask = path.Substring(slash + 1);
            var pattern = new Regex("^" + Regex.Escape(mask.Length == 0 ? "*" : mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$",
                                    RegexOptions.IgnoreCase | RegexOptions.Singleline);
            return Run("Listing of " + remotePath, () => Client.ListDirectory(directory)
                .Where(f => f.Name != "." && f.Name != ".." && pattern.IsMatch(f.Name))
                .Select(f => new SftpItem(f.Name, f.IsRegularFile)).ToList());
        }

        public void Dispose()
        {
            if (_client != null) _client.Dispose();
            _client = null;
        }

        SftpClient Client
        {
            get
            {
                if (State != SftpState.Connected) throw new InvalidOperationException("Not logged in.");
                return _client;
            }
        }

        // Text lines re-ended with newLine; Latin-1 maps every byte to one char and back.
        static byte[] Lines(byte[] data, string newLine)
        {
            var latin1 = Encoding.GetEncoding(28591);
            return latin1.GetBytes(latin1.GetString(data).Replace("\r\n", "\n").Replace("\n", newLine));
        }

        T Run<T>(string what, Func<T> action)
        {
            try { return action(); }
            catch (Exception e)
            {
                Log(LogLevel.Error, what + " failed: " + e.Message);
                throw;
            }
        }

        void Run(string what, Action action) { Run(what, () => { action(); return 0; }); }

        void Log(LogLevel level, string message)
        {
            var writer = LogWriter;
            if (writer != null) writer.Write(level, typeof(Sftp), GetHashCode(), "SFTP", message);
        }
    }
}
