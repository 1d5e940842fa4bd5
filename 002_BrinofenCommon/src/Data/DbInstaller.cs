/*
 * Installs a database from a zipped MSBuild package when its version is not yet recorded on the
 * target server. The assembly overload reads a manifest resource named after the assembly plus
 * ".Db.zip" and forwards its bytes with the assembly's version and file location.
 * VersionCheckInstall asks SqlVersion whether that version is installed in the connection string's
 * initial catalog and only then calls Install. Install unpacks the zip into a temp folder, runs
 * its MsBuild.xml with connection and version properties, writes the build log beside it, and
 * removes the temp files on success. Progress is appended to the caller's message list, created
 * here if null.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using Ionic.Zip;
using Brinofen.Common.Exceptions;
using Brinofen.MSBuild;
using Brinofen.MSBuild.SqlServerTarget;

namespace Brinofen.Common.Data {
    public class DbInstaller {
        public static void VersionCheckInstall(Assembly assemblyWithDbResource, string connectionString, ref string buildOutput, ref List<string> installMessages) {
            var assemblyName = assemblyWithDbResource.GetName().Name;
            var resourceName = assemblyName + ".Db.zip";

            using(var resource = assemblyWithDbResource.GetManifestResourceStream(resourceName)) {
                if(resource == null) {
                    throw new MxException(string.Format("Supplied assembly:[{0}] does not contain a resource named:[{1}]", assemblyName, resourceName));
                }

                var zippedBytes = new byte[resource.Length];
                resource.Read(zippedBytes, 0, (int)resource.Length);

                // The value -1 is passed unchanged into the InstallForApplication build property.
                VersionCheckInstall(zippedBytes, connectionString, -1, assemblyWithDbResource.GetName().Version.ToString(), assemblyWithDbResource.Location, ref buildOutput, ref installMessages);
            }
        }

        public static void VersionCheckInstall(byte[] zippedDb, string connectionString, int installForApplication, string version, string location, ref string buildOutput, ref List<string> installMessages) {
            if(installMessages == null) {
                installMessages = new List<string>();
            }

            var conn = new SqlConnectionStringBuilder(connectionString);

            // The database name checked is the Initial Catalog part of the connection string.
            if(!SqlVersion.IsVersionInstalled(version, conn.InitialCatalog, connectionString)) {
                installMessages.Add(string.Format("DbInstaller.VersionCheckInstall: Database version {0} not installed. Proceeding to install.", version));
                Install(zippedDb, connectionString, installForApplication, version, location, ref buildOutput, ref installMessages);
                return;
            }

            installMessages.Add(string.Format("DbInstaller.VersionCheckInstall: Database version {0} is up-to-date.", version));
        }

        public static void Install(byte[] zippedDb, string connectionString, int installForApplication, string version, string location, ref string buildOutput, ref List<string> installMessages) {
            var conn = new SqlConnectionStringBuilder(connectionString);

            if(installMessages == null) {
                installMessages = new List<string>();
            }

            installMessages.Add(string.Format("Attempting to install database {0} on server {1}...", conn.InitialCatalog, conn.DataSource));

            // The zip gets its own temp file, and the extract folder is made unique by appending
            // the current tick count, so concurrent installs on one machine stay apart.
            var zipFile = Path.GetTempFileName();
            var basePath = Path.Combine(Path.GetTempPath(), "MxClientDbCreate" + DateTime.Now.Ticks);
            Directory.CreateDirectory(basePath);

            File.WriteAllBytes(zipFile, zippedDb);

            using(ZipFile zip = new ZipFile(zipFile)) {
                zip.ExtractAll(basePath);
            }

            var properties = new Dictionary<string, string>();
            // The build receives the folder that holds the file given as location, not the file
            // itself.
            properties.Add("SqlVersionBinPath", Path.GetDirectoryName(location));
            properties.Add("FinalBasePath", basePath);
            properties.Add("ConnectionString", connectionString);
            properties.Add("InstallForApplication", installForApplication.ToString());
            properties.Add("VersionStamp", version.ToString());

            // The package must hold MsBuild.xml at its root, since the project is looked up
            // directly under the extract folder.
            MsBuildApiResult msBuildResult = MsBuildApiRunner.BuildProject(Path.Combine(basePath, "MsBuild.xml"), properties);

            var logFile = Path.Combine(basePath, "MsBuild.log");
            // The log is written before the success check, so a failed build still leaves its
            // output on disk.
            File.WriteAllText(logFile, msBuildResult.BuildOutput);

            // On failure both the temp zip and the extract folder are left in place, so the folder
            // named in the exception can still be inspected.
            if(!msBuildResult.Success) {
                throw new MxException(string.Format("Failed to install database. Check the log at {0}", logFile));
            }

            // Try to cleanup temp files
            File.Delete(zipFile);
            var directories = new[] { basePath };
            foreach(var directory in directories) {
                // Only an IOException while deleting is turned into a warning message; any other
                // exception still propagates after the build has succeeded.
                try {
                    Directory.Delete(directory, true);
                }
                catch(IOException ex) {
                    installMessages.Add(string.Format("DbInstaller.Install: Warning - failed to cleanup folder {0}. Error: {1}", directory, ex.Message));
                }
            }

            installMessages.Add(string.Format("DbInstaller.Install: Database version {0} was installed. ", version));
            // buildOutput is only assigned once the install has succeeded.
            buildOutput = msBuildResult.BuildOutput;
        }
    }
}
