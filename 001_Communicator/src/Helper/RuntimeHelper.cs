using Serilog;

namespace Communicator.Helper
{
    /// <summary>
    /// Paths and the life cycle of the running program.
    /// </summary>
    public class RuntimeHelper
    {
        private static readonly RuntimeHelper instance = new RuntimeHelper();

        /// <summary>
        /// Set by Program once the web application is built; StopApplication ends it.
        /// </summary>
        public static IHostApplicationLifetime? lifetime;

        public static RuntimeHelper GetInstance()
        {
            return instance;
        }

        /// <summary>
        /// The folder for the database, the ini files and the updates, from the setting
        /// "commonAppPath"; created when missing.
        /// </summary>
        public string GetCommonAppPath()
        {
            string path = Program.config["commonAppPath"];
            Directory.CreateDirectory(path);
            return path;
        }

        public static string GetBaseUrl()
        {
            return Program.config["baseUrl"];
        }

        public static void StopApplication()
        {
            Log.Information("Stopping the application");
            if (lifetime == null)
            {
                Environment.Exit(0);
            }
            lifetime.StopApplication();
        }
    }
}
