using Communicator;
using Communicator.Helper;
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

        protected TestEnvironment(Dictionary<string, string?>? settings = null)
        {
            appPath = Directory.CreateTempSubdirectory("communicator-test").FullName;
            var values = new Dictionary<string, string?> { { "commonAppPath", appPath }, { "debug", "no" } };
            foreach (var setting in settings ?? new Dictionary<string, string?>())
            {
                values[setting.Key] = setting.Value;
            }
            Program.config = new ConfigurationBuilder().AddInMemoryCollection(values).Build();
            FileHelper.iniFile = null;
            RuntimeHelper.lifetime = null;
        }
    }
}
