using System.Data.SQLite;
using System.Globalization;
using Communicator.Database;
using Communicator.Helper;
using Communicator.Models;
using Xunit;

namespace Communicator.Tests
{
    public class DatabaseTests : TestEnvironment
    {
        [Fact]
        public void PurgeTimerDeletesHistoryAndProgressOlderThanSevenDays()
        {
            string old = DateTime.Now.AddDays(-8).ToString("yyyyMMddHHmmss");
            var history = new HistoryDB();
            history.AddHistory(new HistoryModel { dateDone = old, result = "old" });
            history.AddHistory(new HistoryModel { dateDone = DateTimeHelper.GetDateTimeString(), result = "new" });
            new ProgressDB();
            using (var conn = new SQLiteConnection(connectionString))
            {
                conn.Open();
                new SQLiteCommand("INSERT INTO progress (date, message) VALUES ('" + old + "', 'old'), ('" + DateTimeHelper.GetDateTimeString() + "', 'new')", conn).ExecuteNonQuery();
            }

            new PurgeDataBaseTimer(50);
            Thread.Sleep(1000);

            Assert.Equal(new[] { "new" }, history.GetList().Select(h => h.result));
            using (var conn = new SQLiteConnection(connectionString))
            {
                conn.Open();
                Assert.Equal("new", new SQLiteCommand("SELECT group_concat(message) FROM progress", conn).ExecuteScalar());
            }
        }

        [Fact]
        public void DevicesAreAddedListedAndDeleted()
        {
            var db = new DevicesDB();
            db.AddDevice(new DevicesModel { type = "usb", product = "first", priority = 2 });
            db.AddDevice(new DevicesModel { type = "com", product = "second" });
            Assert.Equal(new[] { "first", "second" }, db.GetList().Select(d => d.product));
            Assert.Equal(2, db.GetList()[0].priority);
            db.DeleteAll();
            Assert.Empty(db.GetList());
        }

        [Fact]
        public void FontKeysAreKeptAndWrittenToTheIni()
        {
            var db = new FontDB();
            var fonts = FontModel.InitFontModel();
            fonts.Add("sf0", "arial.ttf|12");
            db.UpdateFontModel(fonts);
            fonts.Add("sf0", "arialbd.ttf|13");
            fonts.Add("ff1", "free.ttf|4");
            db.UpdateFontModel(fonts);

            var stored = db.GetFonts();
            Assert.Equal(new[] { "ff1", "sf0" }, stored.fonts.Keys.OrderBy(k => k));
            Assert.Equal("arialbd.ttf", stored.GetFileName("sf0"));

            FileHelper.WriteIniFile();
            string ini = File.ReadAllText(FileHelper.iniFile);
            Assert.Contains("sf0=" + Path.Combine(appPath, "Fonts", "arialbd.ttf"), ini);
            Assert.Contains("ff1=" + Path.Combine(appPath, "Fonts", "ff", "free.ttf"), ini);
        }

        [Fact]
        public void StoredLanguageIsApplied()
        {
            new SettingsDB().Add(new SettingsModel("language", "fr-FR", 1), false);
            LanguageHelper.CheckCurrentLanguage();
            Assert.Equal("fr-FR", CultureInfo.DefaultThreadCurrentUICulture!.Name);
            Assert.False(LanguageHelper.ChangeLanguage("xx-XX"));
            Assert.Equal("fr-FR", CultureInfo.DefaultThreadCurrentCulture!.Name);
        }
    }
}
