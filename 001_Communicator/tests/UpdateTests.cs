/*
 * Runs the Updater and UpdateFonts against a newly started update server and checks what ends up
 * in the test folder. Each test gets its own server, with form ID 5 and secret abc, and an update
 * configuration that holds the same values. MakeRelease builds a release as a shell script with a
 * cabinet appended and zips it into the server's release folder under a name that gives its
 * released date. RuntimeHelper.lifetime is replaced so the tests can see whether the updater asked
 * the program to stop.
 */
using System.Diagnostics;
using System.IO.Compression;
using Communicator.Helper;
using Communicator.Models;
using Microsoft.Extensions.Hosting.Internal;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace Communicator.Tests
{
    public class UpdateTests : TestEnvironment, IDisposable
    {
        /// <summary>
        /// Released date of the built releases; the server gives a release's file name without
        /// extension as its date.
        /// </summary>
        private const string DATE = "20261214093000";
        /// <summary>
        /// Created anew for each test, with the form ID and secret that the configuration written
        /// in the constructor must match.
        /// </summary>
        private readonly UpdateServerProcess server = new UpdateServerProcess("5", "abc");
        private readonly ApplicationLifetime lifetime = new ApplicationLifetime(NullLogger<ApplicationLifetime>.Instance);
        private readonly string installerLog;

        public UpdateTests()
        {
            RuntimeHelper.lifetime = lifetime;
            installerLog = Path.Combine(appPath, "installer.log");
            // An empty RELEASED_DATE means no release is installed yet; SECRET is kept encrypted,
            // the way the register action stores it.
            new UpdateConfiguration().AddKeys(new Dictionary<string, string> {
                { "UPDATE_SERVER", server.server }, { "SECRET", SecurityHelper.EncryptString("abc") }, { "FORM_ID", "5" }, { "RELEASED_DATE", "" } });
        }

        public void Dispose()
        {
            server.Dispose();
        }

        [Fact]
        public void UpdateIsDownloadedUnpackedAndTheInstallerStarted()
        {
            // The xunit assembly serves as the Communicator.dll inside the cabinet, which gives a
            // file version this test can look up.
            string dll = typeof(FactAttribute).Assembly.Location;
            MakeRelease(DATE + ".zip", dll);
            new Communicator.Database.SettingsDB();

            new Updater().Update();

            string update = Path.Combine(appPath, "update");
            // The installer comes out of the zip into the update folder with an ini named after
            // the same date beside it, and the folder named DATE that the release was unpacked
            // into is gone afterwards.
            Assert.True(File.Exists(Path.Combine(update, "FabrikamETLSetup_" + DATE + ".exe")));
            Assert.True(File.Exists(Path.Combine(update, "communicator_" + DATE + ".ini")));
            Assert.False(Directory.Exists(Path.Combine(update, DATE)));
            var config = new UpdateConfiguration();
            Assert.Equal(DATE, config.GetKey("RELEASED_DATE"));
            // VERSION is the file version of the Communicator.dll taken from the cabinet.
            Assert.Equal(FileVersionInfo.GetVersionInfo(dll).FileVersion, config.GetKey("VERSION"));
            // Once the installer is started, the updater asks the program to stop.
            Assert.True(lifetime.ApplicationStopping.IsCancellationRequested);
            for (int i = 0; i < 50 && !File.Exists(installerLog); i++)
            {
                Thread.Sleep(100);
            }
            Assert.True(File.Exists(installerLog));
        }

        /// <summary>
        /// With no file on the server the answer is NO UPDATE; a release dated like the stored date
        /// is not new; a .bin file is the newest release but not of a known type. In each case no
        /// update folder appears, the stored date stays and the program keeps running.
        /// </summary>
        [Theory]
        [InlineData(null, "")]
        [InlineData(DATE + ".zip", DATE)]
        [InlineData(DATE + ".bin", "")]
        public void NothingIsInstalledWithoutANewReleaseOfAKnownType(string? release, string releasedDate)
        {
            if (release != null)
            {
                MakeRelease(release, typeof(FactAttribute).Assembly.Location);
            }
            new UpdateConfiguration().AddKeys(new Dictionary<string, string> { { "RELEASED_DATE", releasedDate } });

            new Updater().Update();

            Assert.False(Directory.Exists(Path.Combine(appPath, "update")));
            Assert.Equal(releasedDate, new UpdateConfiguration().GetKey("RELEASED_DATE"));
            Assert.False(lifetime.ApplicationStopping.IsCancellationRequested);
        }

        [Fact]
        public void UpdateWhoseInstallerDoesNotStartIsTriedAgain()
        {
            // The installer gets a file mode under which it does not start, so RELEASED_DATE stays
            // empty and the next Update tries again.
            MakeRelease(DATE + ".zip", typeof(FactAttribute).Assembly.Location, (UnixFileMode)0x1A4);

            new Updater().Update();

            Assert.Equal(string.Empty, new UpdateConfiguration().GetKey("RELEASED_DATE"));
            Assert.False(lifetime.ApplicationStopping.IsCancellationRequested);
        }

        [Fact]
        public void MissingFontsAreDownloadedIntoTheirFolders()
        {
            // Fonts keyed ff go below Fonts/ff, while sf0 goes into Fonts itself.
            string freeFonts = Path.Combine(appPath, "Fonts", "ff");
            foreach (var name in new[] { "sys.ttf", "free.ttf", "kept.ttf", "evil.ttf" })
            {
                File.WriteAllText(Path.Combine(server.fonts, name), "server " + name);
            }
            Directory.CreateDirectory(freeFonts);
            File.WriteAllText(Path.Combine(freeFonts, "kept.ttf"), "local");
            var fonts = new FontModel();
            fonts.Add("sf0", "sys.ttf|1");
            fonts.Add("ff0", "free.ttf|2");
            fonts.Add("ff1", "kept.ttf|3");
            // Two folders up from Fonts/ff is appPath; the assertion below checks that no evil.ttf
            // is written there.
            fonts.Add("ff2", "../../evil.ttf|4");
            // missing.ttf is not on the server, and its 404 must leave no file behind.
            fonts.Add("ff3", "missing.ttf|5");

            new UpdateFonts().Update("wes", fonts, server.server);

            Assert.Equal("server sys.ttf", File.ReadAllText(Path.Combine(Path.Combine(appPath, "Fonts"), "sys.ttf")));
            Assert.Equal("server free.ttf", File.ReadAllText(Path.Combine(freeFonts, "free.ttf")));
            // A font already present locally is not downloaded again.
            Assert.Equal("local", File.ReadAllText(Path.Combine(freeFonts, "kept.ttf")));
            Assert.False(File.Exists(Path.Combine(appPath, "evil.ttf")));
            Assert.False(File.Exists(Path.Combine(freeFonts, "missing.ttf")));
        }

        /// <summary>
        /// A release: the installer script with a cabinet appended that holds ETLx86/Communicator.dll.
        /// </summary>
        private void MakeRelease(string name, string dll, UnixFileMode mode = (UnixFileMode)0x1ED)
        {
            string folder = Directory.CreateTempSubdirectory("release").FullName;
            Directory.CreateDirectory(Path.Combine(folder, "ETLx86"));
            File.Copy(dll, Path.Combine(folder, "ETLx86", "Communicator.dll"));
            // gcab -c -z creates the compressed cabinet update.cab holding ETLx86/Communicator.dll
            // under that relative path.
            var gcab = new ProcessStartInfo("gcab") { WorkingDirectory = folder };
            foreach (var arg in new[] { "-c", "-z", "update.cab", "ETLx86/Communicator.dll" })
            {
                gcab.ArgumentList.Add(arg);
            }
            Process.Start(gcab)!.WaitForExit();

            string installer = Path.Combine(folder, "FabrikamETLSetup_" + DATE + ".exe");
            // exit 0 ends the script before the cabinet bytes appended next, so the shell never
            // reads them.
            File.WriteAllText(installer, "#!/bin/sh\necho ran >> " + installerLog + "\nexit 0\n");
            // The cabinet is appended to the script, and the updater is expected to find and
            // unpack it there.
            using (var stream = new FileStream(installer, FileMode.Append))
            {
                stream.Write(File.ReadAllBytes(Path.Combine(folder, "update.cab")));
            }
            File.SetUnixFileMode(installer, mode);
            // The zip holds only the installer, under the name that sets the release date and type
            // the server offers.
            using (var zip = ZipFile.Open(Path.Combine(server.releases, name), ZipArchiveMode.Create))
            {
                zip.CreateEntryFromFile(installer, Path.GetFileName(installer));
            }
        }
    }
}
