using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using Microsoft.Build.BuildEngine;
using Microsoft.Build.Framework;

namespace Brinofen.MSBuild
{
    public class MsBuildApiResult
    {
        public bool Success { get; set; }
        public string BuildOutput { get; set; }
    }

    /// <summary>
    /// Builds an MSBuild project in process with the given global properties and keeps the log.
    /// It uses the MSBuild engine API that Mono implements in full.
    /// </summary>
    public static class MsBuildApiRunner
    {
        public static MsBuildApiResult BuildProject(string projectFile, Dictionary<string, string> properties)
        {
            var output = new StringWriter();
            var engine = new Engine();
            engine.RegisterLogger(new ConsoleLogger(LoggerVerbosity.Normal, output.WriteLine, null, null));
            var project = new Project(engine);
            project.Load(projectFile);
            foreach (var property in properties)
                project.GlobalProperties.SetProperty(property.Key, property.Value);
            var success = project.Build();
            engine.UnregisterAllLoggers();
            return new MsBuildApiResult { Success = success, BuildOutput = output.ToString() };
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
