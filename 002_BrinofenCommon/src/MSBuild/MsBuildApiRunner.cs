using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using Microsoft.Build.Evaluation;
using Microsoft.Build.Framework;
using Microsoft.Build.Logging;

namespace Brinofen.MSBuild
{
    public class MsBuildApiResult
    {
        public bool Success { get; set; }
        public string BuildOutput { get; set; }
    }

    /// <summary>
    /// Builds an MSBuild project in process with the given global properties and keeps the log.
    /// </summary>
    public static class MsBuildApiRunner
    {
        public static MsBuildApiResult BuildProject(string projectFile, Dictionary<string, string> properties)
        {
            var output = new StringWriter();
            var logger = new ConsoleLogger(LoggerVerbosity.Normal, output.Write, null, null);
            using (var collection = new ProjectCollection(properties))
            {
                var project = collection.LoadProject(projectFile);
                var success = project.Build(logger);
                collection.UnloadAllProjects();
                return new MsBuildApiResult { Success = success, BuildOutput = output.ToString() };
            }
        }
    }
}

namespace Brinofen.MSBuild.SqlServerTarget
{
    /// <summary>
    /// Reads the versions an install has recorded in the database's dbo.tbDatabaseVersion.
    /// </summary>
    public static class SqlVersion
    {
        public static bool IsVersionInstalled(string version, string databaseName, string connectionString)
        {
            using (var connection = new SqlConnection(connectionString))
            using (var command = new SqlCommand("SELECT COUNT(*) FROM dbo.tbDatabaseVersion WHERE DatabaseName = @databaseName AND Version = @version", connection))
            {
                command.Parameters.AddWithValue("@databaseName", databaseName);
                command.Parameters.AddWithValue("@version", version);
                connection.Open();
                try
                {
                    return System.Convert.ToInt32(command.ExecuteScalar()) > 0;
                }
                catch (SqlException)
                {
                    // No version table yet: nothing has been installed.
                    return false;
                }
            }
        }
    }
}
