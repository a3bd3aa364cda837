using Communicator;
using Communicator.Database;
using Communicator.Helper;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Extensions.Configuration;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Communicator.Tests
{
    /// <summary>
    /// Points the program's configuration at a new, empty folder for each test.
    /// </summary>
    public abstract class TestEnvironment
    {
        protected readonly string appPath;
        protected string connectionString => "Data Source=" + Path.Combine(appPath, "ET-local.db");

        // a database made once: the timers of earlier tests' programs go on in this process and
        // would otherwise race a test in making its database
        private static readonly string database = CreateDatabase();

        protected TestEnvironment(Dictionary<string, string?>? settings = null)
        {
            appPath = Directory.CreateTempSubdirectory("communicator-test").FullName;
            File.Copy(database, Path.Combine(appPath, "ET-local.db"));
            var values = new Dictionary<string, string?> { { "commonAppPath", appPath }, { "debug", "no" } };
            foreach (var setting in settings ?? new Dictionary<string, string?>())
            {
                values[setting.Key] = setting.Value;
            }
            Program.config = new ConfigurationBuilder().AddInMemoryCollection(values).Build();
            FileHelper.iniFile = null;
            RuntimeHelper.lifetime = null;
        }

        private static string CreateDatabase()
        {
            string folder = Directory.CreateTempSubdirectory("communicator-db").FullName;
            Program.config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { { "commonAppPath", folder } }).Build();
            SQLiteAdapter.CreateDataBase();
            return Path.Combine(folder, "ET-local.db");
        }

        /// <summary>
        /// Starts the program's web application on this test's folder.
        /// </summary>
        protected HttpClient StartProgram()
        {
            Environment.SetEnvironmentVariable("commonAppPath", appPath);
            return new WebApplicationFactory<Program>().CreateClient(new WebApplicationFactoryClientOptions { AllowAutoRedirect = false });
        }

        /// <summary>
        /// Writes an executable script that appends, after a short wait, its name and arguments to log.
        /// </summary>
        protected static string WriteScript(string path, string log)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path)!);
            File.WriteAllText(path, "#!/bin/sh\nsleep 0.3\necho \"$(basename \"$0\") $@ $(grep '^charset=' \"$1\" 2>/dev/null | tr -d '\\r')\" >> " + log + "\n");
            File.SetUnixFileMode(path, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
            return path;
        }
    }
}
