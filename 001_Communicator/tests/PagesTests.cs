using Communicator.Controllers;
using Communicator.Database;
using Communicator.Helper;
using Communicator.Models;
using Xunit;

namespace Communicator.Tests
{
    public class PagesTests : TestEnvironment
    {
        [Fact]
        public async Task PagesShowTheDatabaseAndTheUploadIsImportedAndExported()
        {
            using var client = StartProgram();

            new HistoryDB().AddHistory(new HistoryModel { action = "print", dateDone = DateTimeHelper.GetDateTimeString(), result = "printed fine", requestID = 7 });
            new DevicesDB().AddDevice(new DevicesModel { type = "usb", vendor = "Boca", product = "Lemur", port = "USB001" });
            Assert.Contains("No request in progress", await client.GetStringAsync(HomeController.getRouteHome()));
            Assert.Contains("printed fine", await client.GetStringAsync(HomeController.getRouteHistory()));
            Assert.Contains("Lemur", await client.GetStringAsync(ServiceController.getRouteServices()));

            string secret = SecurityHelper.EncryptString("s3cret");
            var form = new MultipartFormDataContent();
            form.Add(new ByteArrayContent(System.Text.Encoding.ASCII.GetBytes("[local]\r\ncharset=utf-8\r\nproxyPassword=" + secret + "\r\n[printplugin]\r\ndpi=300\r\n")), "file", "communicator.ini");
            var response = await client.PostAsync("/Home/Upload", form);
            Assert.Contains("The configuration was imported.", await response.Content.ReadAsStringAsync());

            Assert.Equal("300", new PrinterDB().GetModelBySectionAndName("printplugin", "dpi")!.GetValue());
            Assert.Equal("s3cret", new SettingsDB().GetModelBySectionAndName("local", "proxyPassword")!.GetValue());
            string ini = File.ReadAllText(Path.Combine(appPath, "communicator.ini"));
            Assert.Contains("dpi=300", ini);
            string exported = ini.Split(Environment.NewLine).Single(l => l.StartsWith("proxyPassword=")).Substring(14);
            Assert.NotEqual("s3cret", exported);
            Assert.Equal("s3cret", SecurityHelper.DecryptString(exported));
        }
    }
}
