/*
 * Drives the program through its request endpoint and checks what that does to its database, ini
 * file and started processes. The print test runs a walker in this process. The failed-tick test
 * instead runs the built program as a separate process on the same database file and steers it by
 * editing tables through Sql. Modules and launchers are shell scripts from WriteScript that append
 * a line to a log, so each test polls for that log with a bounded wait before asserting on it.
 */
using Communicator.Database;
using Communicator.Helper;
using Communicator.Models;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace Communicator.Tests
{
    public class RequestTests : TestEnvironment
    {
        [Fact]
        public async Task ModuleRequestIsQueuedStartedOnceAndEndedIntoTheHistory()
        {
            using var client = StartProgram();
            new PrinterDB().Add(new PrinterModel("charset", "utf-8"), false);
            FileHelper.WriteIniFile();
            string log = Path.Combine(appPath, "modules.log");
            Directory.SetCurrentDirectory(appPath);
            WriteScript(Path.Combine(appPath, "Modules", "mod_printer_ex.exe"), log);

            // The print action answers with the queued request's id, tid=1 in the fresh database,
            // and charset=cp1252 travels with the request.
            Assert.Equal("tid=1", await client.GetStringAsync("/Home/request?action=print&charset=cp1252"));
            new Walker(50, NullLogger.Instance);
            // Waits at most 5 s (50 × 100 ms) for the module's first log line; the script itself
            // sleeps 0.3 s before it writes.
            for (int i = 0; i < 50 && !File.Exists(log); i++)
            {
                Thread.Sleep(100);
            }
            // A further 500 ms, longer than the script's 0.3 s delay, gives a second start of the
            // same request time to reach the log, so the single-line assertion below shows the
            // request was started only once.
            Thread.Sleep(500);

            // The script's arguments are the ini file and the request id 1, and its grep reads
            // charset=cp1252 from that ini: while the module runs, the request's value is in the
            // ini in place of the stored utf-8.
            Assert.Equal(new[] { "mod_printer_ex.exe " + FileHelper.iniFile + " 1 charset=cp1252" }, File.ReadAllLines(log));
            // After the run the ini holds the printer's stored charset=utf-8 again.
            Assert.Contains("charset=utf-8", File.ReadAllText(FileHelper.iniFile));
            Assert.Contains("Request 1 (print) in progress", await client.GetStringAsync("/"));

            // Ending the request moves it from the queue into the history with its result text,
            // and the home page falls back to the idle message.
            RequestWorker.EndRequest(1, "printed");
            var history = new HistoryDB().GetList().Single();
            Assert.Equal(("print", "printed", 1), (history.action, history.result, history.requestID));
            // The history keeps the request's parameters as CRLF-terminated name=value lines.
            Assert.Contains("charset=cp1252\r\n", history.request);
            Assert.NotEqual(string.Empty, history.dateStart);
            Assert.Null(new RequestDB().Get(1));
            Assert.Contains("No request in progress", await client.GetStringAsync("/"));
        }

        [Fact]
        public void WalkerGoesOnAfterAFailedTick()
        {
            // the program runs alone in its own process; the walkers of this process look elsewhere
            string log = Path.Combine(appPath, "modules.log");
            WriteScript(Path.Combine(appPath, "Modules", "mod_printer_ex.exe"), log);
            // Program.config still points at appPath here, so this acts on the test's own database
            // before its tables are edited.
            SQLiteAdapter.CreateDataBase();
            Program.config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?> { { "commonAppPath", Directory.CreateTempSubdirectory().FullName } }).Build();
            // Without the modules table the walker's tick fails once it has taken a request, and
            // that is the failure this test expects the walker to get past.
            Sql("ALTER TABLE modules RENAME TO modules_gone");
            Sql("INSERT INTO request (action, state) VALUES ('print', 'o')");

            // Binding to port 0 lets the system choose a free port; the listener is closed again
            // so the child program can listen on it.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            int port = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            // The built program runs in its own process with the same commonAppPath, so it shares
            // this database file, and it ticks every 100 ms.
            var info = new System.Diagnostics.ProcessStartInfo("dotnet") { WorkingDirectory = appPath, RedirectStandardOutput = true };
            foreach (var arg in new[] { Path.Combine(AppContext.BaseDirectory, "Communicator.dll"), "--commonAppPath", appPath,
                "--walkerInterval", "100", "--baseUrl", "http://localhost:" + port })
            {
                info.ArgumentList.Add(arg);
            }
            using var program = System.Diagnostics.Process.Start(info)!;
            try
            {
                // Waits up to 10 s (100 × 100 ms) for request 1 to reach the work state, that is,
                // until a tick has taken it and then met the missing table.
                for (int i = 0; i < 100 && (string)Sql("SELECT state FROM request WHERE tid=1")! != RequestModel.ACTION_STATE_WORK; i++)
                {
                    Thread.Sleep(100);
                }
                // With the table back and a second open request queued, the module log can only
                // appear if the walker kept ticking after the failed one.
                Sql("ALTER TABLE modules_gone RENAME TO modules");
                Sql("INSERT INTO request (action, state) VALUES ('print', 'o')");
                for (int i = 0; i < 50 && !File.Exists(log); i++)
                {
                    Thread.Sleep(100);
                }
                Assert.True(File.Exists(log));
            }
            finally
            {
                // Killed in finally, so the child process does not outlive a failed assertion.
                program.Kill();
            }
        }

        /// <summary>
        /// Runs one statement on a fresh connection to this test's database and returns the first
        /// column of the first row, or null when there is no row.
        /// </summary>
        private object? Sql(string command)
        {
            using var conn = new System.Data.SQLite.SQLiteConnection(connectionString);
            conn.Open();
            return new System.Data.SQLite.SQLiteCommand(command, conn).ExecuteScalar();
        }

        [Fact]
        public async Task UnknownActionIsRefused()
        {
            using var client = StartProgram();
            // An action the endpoint does not know gets a 400 answer and queues nothing.
            Assert.Equal(System.Net.HttpStatusCode.BadRequest, (await client.GetAsync("/Home/request?action=login")).StatusCode);
            Assert.Null(new RequestDB().GetFirstOpenRequest());
        }

        /// <summary>
        /// Only the first case registers. An empty key, a formID of 0 or a returnURL without scheme
        /// and host each give register_result=-2. The result is joined with &amp; because returnURL
        /// already carries the query x=1.
        /// </summary>
        [Theory]
        [InlineData("formID=5&registerKey=abc&returnURL=https%3A%2F%2Flocalhost%2Fr%3Fx%3D1", "https://localhost/r?x=1&register_result=1")]
        [InlineData("formID=5&registerKey=&returnURL=https%3A%2F%2Flocalhost%2Fr%3Fx%3D1", "https://localhost/r?x=1&register_result=-2")]
        [InlineData("formID=0&registerKey=abc&returnURL=https%3A%2F%2Flocalhost%2Fr%3Fx%3D1", "https://localhost/r?x=1&register_result=-2")]
        [InlineData("formID=5&registerKey=abc&returnURL=r%3Fx%3D1", "r?x=1&register_result=-2")]
        public async Task RegisterRedirectsToTheResult(string query, string location)
        {
            using var client = StartProgram();
            var response = await client.GetAsync("/Home/request?action=register&" + query);
            Assert.Equal(location, response.Headers.Location!.ToString());

            var config = new UpdateConfiguration();
            // A successful register stores the returnURL's host, localhost, as UPDATE_SERVER; a
            // failed one leaves it empty.
            Assert.Equal(location.EndsWith("=1") ? "localhost" : string.Empty, config.GetKey("UPDATE_SERVER"));
            if (location.EndsWith("=1"))
            {
                // The key is stored encrypted and decrypts back to abc.
                Assert.Equal("abc", SecurityHelper.DecryptString(config.GetKey("SECRET")));
                Assert.Equal("5", config.GetKey("FORM_ID"));
            }
        }

        [Fact]
        public async Task CrmExportIsWrittenAndTheLauncherStarted()
        {
            using var client = StartProgram();
            string export = Path.Combine(appPath, "crm", "export.txt");
            string log = Path.Combine(appPath, "launcher.log");
            var crm = new CrmDB();
            crm.Add(new CrmModel("crm_file_path", export), false);
            crm.Add(new CrmModel("crm_launcher", WriteScript(Path.Combine(appPath, "launcher.sh"), log)), false);

            // customerId=4711 goes into the export file as one CRLF line, and the launcher is
            // started with the export path as its only argument; it runs on its own, hence the
            // wait below.
            Assert.Equal("launched", await client.GetStringAsync("/Home/request?action=kobcrm&customerId=4711"));
            Assert.Equal("CUSTOMERID=4711\r\n", File.ReadAllText(export));
            for (int i = 0; i < 50 && !File.Exists(log); i++)
            {
                Thread.Sleep(100);
            }
            // The script's charset grep finds nothing in the export, so Trim only drops the
            // trailing space and newline.
            Assert.Equal("launcher.sh " + export, File.ReadAllText(log).Trim());

            Assert.Equal("invalid customer id", await client.GetStringAsync("/Home/request?action=kobcrm&customerId="));
            // Storing an empty launcher under the same key is expected to replace the previous
            // one.
            crm.Add(new CrmModel("crm_launcher", ""), false);
            Assert.Equal("crm_launcher is invalid", await client.GetStringAsync("/Home/request?action=kobcrm&customerId=1"));
        }
    }
}
