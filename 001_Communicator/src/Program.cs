using Communicator.Database;
using Communicator.Helper;
using Communicator.Models;
using Serilog;

namespace Communicator
{
    public class Program
    {
        public static IConfiguration config;

        [STAThread]
        public static void Main(string[] args)
        {
            var builder = WebApplication.CreateBuilder(new WebApplicationOptions { Args = args, ContentRootPath = AppContext.BaseDirectory });
            config = builder.Configuration;
            Log.Logger = new LoggerConfiguration().ReadFrom.Configuration(config).CreateLogger();
            builder.Host.UseSerilog();
            builder.WebHost.UseUrls(RuntimeHelper.GetBaseUrl());
            builder.Services.AddControllersWithViews();
            builder.Services.AddLocalization(o => o.ResourcesPath = "Resources");

            var app = builder.Build();
            app.MapControllerRoute("default", "{controller=Home}/{action=Index}/{id?}");
            RuntimeHelper.lifetime = app.Lifetime;

            SQLiteAdapter.CreateDataBase();
            LanguageHelper.CheckCurrentLanguage();
            FileHelper.WriteIniFile();
            new Updater().Update();
            new Walker(int.Parse(config["walkerInterval"]), app.Services.GetRequiredService<ILogger<Walker>>());
            new PurgeDataBaseTimer(int.Parse(config["purgeInterval"]));

            if (app.Lifetime.ApplicationStopping.IsCancellationRequested)
            {
                return;
            }
            app.Start();
#if WINDOWS
            new Visualizer(app.Services.GetRequiredService<Microsoft.Extensions.Localization.IStringLocalizer<Visualizer>>(), int.Parse(config["iconInterval"]));
#endif
            app.WaitForShutdown();
        }
    }
}
