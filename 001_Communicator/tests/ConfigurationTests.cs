using System.Data.SQLite;
using System.Text;
using Communicator.Controllers;
using Communicator.Database;
using Communicator.Helper;
using Communicator.Models;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace Communicator.Tests
{
    public class ConfigurationTests : TestEnvironment
    {
        [Fact]
        public void SecureNamesAreStoredAndExportedEncrypted()
        {
            var reader = new IniFileReader();
            reader.readIniFile(Encoding.ASCII.GetBytes("[printplugin]\r\nproxypwd=" + SecurityHelper.EncryptString("pw") + "\r\nproxyuser=me ; comment\r\n[unknown]\r\nx=1\r\n"));
            reader.importConfiguration();

            using (var conn = new SQLiteConnection(connectionString))
            {
                conn.Open();
                var stored = (string)new SQLiteCommand("SELECT value FROM print_ini WHERE name='proxypwd'", conn).ExecuteScalar()!;
                Assert.Equal("pw", SecurityHelper.DecryptString(stored));
            }
            Assert.Equal("me", new PrinterDB().GetModelBySectionAndName("printplugin", "proxyuser")!.GetValue());

            FileHelper.WriteIniFile(false);
            Assert.Contains("proxypwd=pw" + Environment.NewLine, File.ReadAllText(FileHelper.iniFile));
            FileHelper.WriteIniFile();
            string ini = File.ReadAllText(FileHelper.iniFile);
            Assert.DoesNotContain("proxypwd=pw", ini);
            Assert.DoesNotContain("[unknown]", ini);
        }

        [Theory]
        [InlineData("update", "charset", "x")]
        [InlineData("Local", "charset", "x")]
        [InlineData("local", "proxyuser", "x")]
        [InlineData("crm", "crm_file_template", "/tmp/t.txt")]
        [InlineData("local", "language", "de-de")]
        public void ValidationRefuses(string section, string name, string value)
        {
            Assert.False(new ValidationHelper(new SectionModel(section, name, value)).validate());
        }

        [Fact]
        public void ValidationRefusesLongValuesAndAcceptsAllowedOnes()
        {
            Assert.False(new ValidationHelper(new SettingsModel("charset", new string('x', 256), 1)).validate());
            Assert.True(new ValidationHelper(new SettingsModel("charset", new string('x', 255), 1)).validate());
            Assert.True(new ValidationHelper(new SpecialPrinterModel("dpi", "300", 4)).validate());
        }

        [Fact]
        public void EqualSectionModelsAreOneKey()
        {
            Assert.True(new HashSet<SectionModel> { new PrinterModel("dpi", "300", 1) }.Contains(new PrinterModel("dpi", "300", 0)));
        }

        [Theory]
        [InlineData("a.ini", "", 100)]
        [InlineData("a.ini", "[local]\r\ncharset=utf-8\r\n", 5)]
        [InlineData("a.exe", "[local]\r\n", 100)]
        [InlineData("noextension", "[local]\r\n", 100)]
        [InlineData("a.ini", "[local]\r\ncharset=\u00e4\r\n", 100)]
        public async Task UploadsAreRefused(string fileName, string content, long limit)
        {
            Assert.Empty(await FileValidationHelper.ProcessFormFile(FormFile(fileName, content), NullLogger<HomeController>.Instance, new[] { ".ini" }, limit));
        }

        [Fact]
        public async Task UploadOfPlainIniIsAccepted()
        {
            var bytes = await FileValidationHelper.ProcessFormFile(FormFile("A.INI", "[local]\r\n"), NullLogger<HomeController>.Instance, new[] { ".ini" }, 9);
            Assert.Equal("[local]\r\n", Encoding.ASCII.GetString(bytes));
        }

        private static IFormFile FormFile(string name, string content)
        {
            var data = Encoding.UTF8.GetBytes(content);
            return new FormFile(new MemoryStream(data), 0, data.Length, "file", name);
        }
    }
}
