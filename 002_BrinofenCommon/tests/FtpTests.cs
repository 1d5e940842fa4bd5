/*
 * Exercises the FTP wrapper end to end against local servers. Each test instance gets a fresh GUID
 * id. The constructor writes three id-prefixed files into a temp folder, and Dispose deletes that
 * folder, the download folder and the id folder under the FTP root. Transfer builds one FTP object
 * per call and blocks until the status callback sets the event. Names lists files relative to a
 * folder in sorted order, so tests can compare whole arrays.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using RENVATEC.Utilities.MMSftp;
using Xunit;

namespace Brinofen.Common.Tests
{
    /// <summary>
    /// Transfers through the FTP wrapper, against the loopback servers that .ci/run starts: FTP on
    /// 127.0.0.1:2121 serving /tmp/renvatec-ftp, SFTP on 127.0.0.1:2222 into the user's home.
    /// </summary>
    public class FtpTests : IDisposable
    {
        /// <summary>
        /// User also serves as Transfer's default password. SftpHome ends in a slash, so SftpHome +
        /// _id forms a full remote path.
        /// </summary>
        const string User = "renvatecftp", FtpRoot = "/tmp/renvatec-ftp", SftpHome = "/home/renvatecftp/";
        /// <summary>
        /// _id prefixes every file these tests write, so the shared server folders can be filtered
        /// with an _id mask and files from other runs are not matched.
        /// </summary>
        readonly string _id = Guid.NewGuid().ToString("N"), _local, _got;

        public FtpTests()
        {
            _local = Path.Combine(Path.GetTempPath(), "ftp" + _id);
            // _got is a sibling of _local, not a child, so Dispose must delete it separately. It
            // is not created here.
            _got = _local + "got";
            Directory.CreateDirectory(_local);
            // Each file's content is its bare name, such as "a.txt", so downloads can be checked
            // by content. The .csv file is the one the *.txt masks leave behind.
            foreach (var name in new[] { "a.txt", "b.txt", "c.csv" })
                File.WriteAllText(Path.Combine(_local, _id + name), name);
        }

        public void Dispose()
        {
            // Only these three folders are cleaned. Files the SFTP tests place under SftpHome are
            // not in this list.
            foreach (var folder in new[] { _local, _got, Path.Combine(FtpRoot, _id) })
                if (Directory.Exists(folder)) Directory.Delete(folder, true);
        }

        // Runs one transfer with every option on; FTP answers through the callback, SFTP in line (None).
        static ftpTransferStatus Transfer(ftpTransferType type, string local, string remote, bool sftp, short port = 0, string password = User)
        {
            // status stays None unless the callback runs.
            var status = ftpTransferStatus.None;
            // For SFTP the event starts signalled, so WaitOne returns at once.
            var done = new ManualResetEvent(sftp);
            // A port of 0 picks the protocol's port (2222 for SFTP, 2121 for FTP). The error test
            // passes 1 to override it.
            new FTP("test", User, password, "127.0.0.1", port != 0 ? port : sftp ? (short)2222 : (short)2121, local, remote, true, true, true, true,
                    type, ftpDataTransferMethod.BinaryMode, sftp, null, s => { status = s; done.Set(); return true; }).Transfer();
            // The 60-second bound makes a callback that never fires fail the test instead of
            // hanging it.
            Assert.True(done.WaitOne(60000));
            return status;
        }

        /// <summary>
        /// Substring(folder.Length + 1) strips the folder and its separator, so nested files keep
        /// their subfolder, as in "sub/&lt;id&gt;d.txt". The mask is applied in every subdirectory.
        /// </summary>
        string[] Names(string folder, string mask = "*") { return Directory.GetFiles(folder, mask, SearchOption.AllDirectories).Select(f => f.Substring(folder.Length + 1)).OrderBy(n => n).ToArray(); }

        [Fact]
        public void Ftp_sends_many_safely_and_archives_them_then_gets_them_back_with_their_folders_and_deletes_them()
        {
            var remote = Path.Combine(FtpRoot, _id);
            // A file already waiting in a server subfolder lets the later get show that folders
            // come back too.
            Directory.CreateDirectory(Path.Combine(remote, "sub"));
            File.WriteAllText(Path.Combine(remote, "sub", _id + "d.txt"), "d");

            Assert.Equal(ftpTransferStatus.Complete, Transfer(ftpTransferType.SendMultipleFile, Path.Combine(_local, "*.txt"), "/" + _id + "/", false));
            // sub entries are excluded because the send only puts the two .txt files.
            Assert.Equal(new[] { _id + "a.txt", _id + "b.txt" }, Names(remote).Where(n => !n.StartsWith("sub")));
            // After sending, the .txt files are gone from the top of _local and only c.csv
            // remains.
            Assert.Equal(new[] { _id + "c.csv" }, Directory.GetFiles(_local).Select(Path.GetFileName));
            // The sent files are expected in Archive/<current yyyyMM> under the local folder.
            Assert.Equal(2, Names(Path.Combine(_local, "Archive", DateTime.Now.ToString("yyyyMM"))).Length);

            Assert.Equal(ftpTransferStatus.Complete, Transfer(ftpTransferType.GetMultipleFiles, _got, "/" + _id + "/*.txt", false));
            Assert.Equal(new[] { _id + "a.txt", _id + "b.txt", Path.Combine("sub", _id + "d.txt") }, Names(_got));
            Assert.Equal("a.txt", File.ReadAllText(Path.Combine(_got, _id + "a.txt")));
            // After the get, no files remain in the remote folder, including sub.
            Assert.Empty(Names(remote));
        }

        [Fact]
        public void Sftp_sends_many_then_gets_them_back_with_one_left_under_its_temp_name_by_an_earlier_run()
        {
            Assert.Equal(ftpTransferStatus.None, Transfer(ftpTransferType.SendMultipleFile, Path.Combine(_local, "*.txt"), SftpHome, true));
            Assert.Equal(new[] { _id + "a.txt", _id + "b.txt" }, Names(SftpHome.TrimEnd('/'), _id + "*"));
            File.Move(Path.Combine(SftpHome, _id + "b.txt"), Path.Combine(SftpHome, _id + "b.txt.sftp~"));

            Assert.Equal(ftpTransferStatus.None, Transfer(ftpTransferType.GetMultipleFiles, _got + "\\", SftpHome + _id + "*", true));
            Assert.Equal(new[] { _id + "a.txt", _id + "b.txt" }, Names(_got));
            Assert.Equal("b.txt", File.ReadAllText(Path.Combine(_got, _id + "b.txt")));
            Assert.Empty(Names(SftpHome.TrimEnd('/'), _id + "*"));
        }

        [Fact]
        public void Sftp_refuses_a_server_whose_host_key_is_not_the_one_it_first_presented()
        {
            var knownHosts = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sftp_known_hosts");
            // The known-hosts entry beside the test assembly carries a key that cannot match the
            // server's. The finally block removes it so other SFTP tests are unaffected.
            File.WriteAllText(knownHosts, "127.0.0.1:2222 ssh-ed25519 other\n");
            try { Assert.ThrowsAny<Exception>(() => Transfer(ftpTransferType.SendFile, Path.Combine(_local, _id + "a.txt"), SftpHome + _id + "a.txt", true)); }
            finally { File.Delete(knownHosts); }
            // The refused connection must not have uploaded anything.
            Assert.False(File.Exists(SftpHome + _id + "a.txt"));
        }

        [Fact]
        public void An_unreachable_host_or_a_wrong_password_reports_its_error_status()
        {
            var local = Path.Combine(_local, _id + "a.txt");
            // Nothing listens on loopback port 1, so FTP reports ErrorConnecting. With a wrong
            // password it reports ErrorLoggingOn instead.
            Assert.Equal(ftpTransferStatus.ErrorConnecting, Transfer(ftpTransferType.SendFile, local, "/x.txt", false, 1));
            Assert.Equal(ftpTransferStatus.ErrorLoggingOn, Transfer(ftpTransferType.SendFile, local, "/x.txt", false, 0, "wrong"));
            // SFTP signals the same failure by throwing rather than by returning a status.
            Assert.ThrowsAny<Exception>(() => Transfer(ftpTransferType.SendFile, local, "x.txt", true, 1));
            // Failed sends must leave the local file where it was.
            Assert.True(File.Exists(local));
        }
    }
}
