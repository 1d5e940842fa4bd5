/*
 * Builds a zip in memory that holds a single MsBuild.xml with one Install target, then drives
 * DbInstaller with it. The first VersionCheckInstall runs the build. After the version is recorded
 * in tbDatabaseVersion, a second call skips the build and reports up-to-date. A build that fails
 * must surface as MxException and leave output untouched.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using Brinofen.Common.Data;
using Brinofen.Common.Exceptions;
using Ionic.Zip;
using Xunit;

namespace Brinofen.Common.Tests
{
    /// <summary>DbInstaller: a zipped MSBuild package installs once per database version.</summary>
    public class DbInstallerTests
    {
        /// <summary>
        /// A fresh folder per instance keeps installed.txt from one run out of another.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "dbinstall-" + Guid.NewGuid().ToString("N"));

        private byte[] Package(string target)
        {
            Directory.CreateDirectory(_folder);
            using (var zip = new ZipFile())
            using (var bytes = new MemoryStream())
            {
                // DefaultTargets names Install, so running the package with no explicit target
                // runs the fragment the caller supplied.
                zip.AddEntry("MsBuild.xml", "<Project xmlns=\"http://schemas.microsoft.com/developer/msbuild/2003\" DefaultTargets=\"Install\"><Target Name=\"Install\">" + target + "</Target></Project>");
                zip.Save(bytes);
                return bytes.ToArray();
            }
        }

        [Fact]
        public void InstallsANewVersionAndSkipsAnInstalledOne()
        {
            var database = new SqlConnectionStringBuilder(TestDatabase.ConnectionString).InitialCatalog;
            // TickCount makes the version string new on each run, so the first call cannot find it
            // already recorded.
            var version = "1.0." + Environment.TickCount;
            var package = Package("<WriteLinesToFile File=\"$(SqlVersionBinPath)/installed.txt\" Lines=\"$(VersionStamp);$(InstallForApplication)\" Overwrite=\"true\" />");
            string output = null;
            List<string> messages = null;

            DbInstaller.VersionCheckInstall(package, TestDatabase.ConnectionString, 3, version, Path.Combine(_folder, "x.dll"), ref output, ref messages);
            // Reading this file back shows that VersionStamp received the version string and
            // InstallForApplication received the 3 passed in, and that SqlVersionBinPath is the
            // folder of the x.dll path.
            Assert.Equal(new[] { version, "3" }, File.ReadAllLines(Path.Combine(_folder, "installed.txt")));
            Assert.NotEmpty(output);

            File.Delete(Path.Combine(_folder, "installed.txt"));
            // Recording this database and version makes the next call treat the package as already
            // installed.
            TestDatabase.Scalar("INSERT INTO tbDatabaseVersion (DatabaseName, Version) VALUES (@p0, @p1)", database, version);
            DbInstaller.VersionCheckInstall(package, TestDatabase.ConnectionString, 3, version, Path.Combine(_folder, "x.dll"), ref output, ref messages);
            Assert.False(File.Exists(Path.Combine(_folder, "installed.txt")));
            Assert.Contains(messages, m => m.Contains("up-to-date"));
        }

        [Fact]
        public void AFailedBuildThrows()
        {
            string output = "before";
            List<string> messages = null;
            Assert.Throws<MxException>(() => DbInstaller.Install(Package("<Error Text=\"no server\" />"), TestDatabase.ConnectionString, 1, "9.9", Path.Combine(_folder, "x.dll"), ref output, ref messages));
            // The failed build throws before output is assigned, so the caller's "before"
            // survives.
            Assert.Equal("before", output);
        }
    }
}
