/*
 * Shows a system tray icon whose context menu and double-click open local web pages in the default
 * browser, and animates the icon by cycling through three icon files on a timer. The constructor
 * loads the icons, builds the menu and tray icon through InitializeContext, starts the repeating
 * timer, and then blocks in WF.Application.Run, so it does not return while the message loop is
 * running. The timer and the icon counter are static, so every instance shares them.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Timers;
using Communicator.Controllers;
using Communicator.Helper;
using Communicator.Resources;
using Microsoft.Extensions.Localization;
using Serilog;
using WF = System.Windows.Forms;

namespace Communicator.Models
{
    /// <summary>
    /// Visualizer is class that handles actions that affect the appearance of the system tray icon.
    /// </summary>
    public class Visualizer
    {
        private readonly IStringLocalizer<Visualizer> _localizer;
        static System.Timers.Timer? timer;
        /// <summary>
        /// Index of the icon currently shown. OnTimedEvent keeps it in the range 0 to 2.
        /// </summary>
        static int iconCounter = 0;
        private WF.NotifyIcon? notifyIcon;
        private WF.ContextMenuStrip? contextMenuStrip;
        private WF.ToolStripMenuItem? menuItemExit, menuItemServices, menuItemHistory, menuItemStatus;
        /// <summary>
        /// Holds the three animation frames loaded in the constructor. InitializeContext shows
        /// index 0 first.
        /// </summary>
        private System.Drawing.Icon[] icons = new System.Drawing.Icon[3];
        private IContainer container = null;

        public Visualizer(IStringLocalizer<Visualizer> localizer, int interval)
        {
            _localizer = localizer;
            // The icon files are resolved from the Icons folder next to the running assembly. A
            // missing file makes the constructor throw before any tray icon is created.
            var assemblyLocation = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            var ETL1 = Path.Combine(assemblyLocation, "Icons", "EventTicketingLocal-1.ico");
            var ETL2 = Path.Combine(assemblyLocation, "Icons", "EventTicketingLocal-2.ico");
            var ETL3 = Path.Combine(assemblyLocation, "Icons", "EventTicketingLocal-3.ico");
            icons[0] = new System.Drawing.Icon(ETL1);
            icons[1] = new System.Drawing.Icon(ETL2);
            icons[2] = new System.Drawing.Icon(ETL3);

            InitializeContext();

            // AutoReset makes Elapsed fire again after every interval, given in milliseconds,
            // instead of only once.
            timer = new System.Timers.Timer()
            {
                Interval = interval,
                AutoReset = true,
                Enabled = true
            };
            timer.Elapsed += OnTimedEvent;
            // Runs a message loop with no form on the calling thread. The tray icon's menu and
            // double-click events are delivered through this loop.
            WF.Application.Run();
        }

        private void InitializeContext()
        {
            container = new System.ComponentModel.Container();

            contextMenuStrip = new WF.ContextMenuStrip();

            menuItemServices = new WF.ToolStripMenuItem();
            menuItemServices.ImageIndex = 0;
            // Menu texts come from localizer keys. If a key has no resource, the localizer returns
            // the key name itself.
            menuItemServices.Text = _localizer["l_services"];
            menuItemServices.Click += new EventHandler(menuItemServices_Click);
            menuItemHistory = new WF.ToolStripMenuItem();
            menuItemHistory.ImageIndex = 1;
            menuItemHistory.Text = _localizer["l_history"];
            menuItemHistory.Click += new EventHandler(menuItemHistory_Click);
            menuItemStatus = new WF.ToolStripMenuItem();
            menuItemStatus.ImageIndex = 2;
            menuItemStatus.Text = _localizer["l_statusWarteschlange"];
            menuItemStatus.Click += new EventHandler(menuItemStatus_Click);
            menuItemExit = new WF.ToolStripMenuItem();
            menuItemExit.ImageIndex = 3;
            menuItemExit.Text = _localizer["l_exit"];
            menuItemExit.Click += new EventHandler(menuItemExit_Click);

            contextMenuStrip.Items.AddRange(new WF.ToolStripMenuItem[] {
            menuItemServices,menuItemHistory,menuItemStatus,menuItemExit});

            /* Creating a new instance of the NotifyIcon class. */
            notifyIcon = new WF.NotifyIcon(container);

            notifyIcon.Icon = icons[0];
            try
            {
                notifyIcon.Text = VersionModel.PRODUCT_NAME;
            }
            catch (Exception e)
            {
                Log.Error(e, "Notify Icon failure!");
                notifyIcon.Text = "";
            }
            notifyIcon.ContextMenuStrip = contextMenuStrip;
            notifyIcon.DoubleClick += new EventHandler(notifyIcon_DoubleClick);
            notifyIcon.Visible = true;
        }
        private void menuItemStatus_Click(object sender, EventArgs e)
        {
            CallURL(RuntimeHelper.GetBaseUrl() + HomeController.getRouteHome());
        }
        private void menuItemHistory_Click(object sender, EventArgs e)
        {
            CallURL(RuntimeHelper.GetBaseUrl() + HomeController.getRouteHistory());
        }
        private void menuItemServices_Click(object sender, EventArgs e)
        {
            CallURL(RuntimeHelper.GetBaseUrl() + ServiceController.getRouteServices());
        }
        private void menuItemExit_Click(object sender, EventArgs e)
        {
            // Hiding the icon first removes it from the tray before Environment.Exit ends the
            // process.
            notifyIcon.Visible = false;
            Environment.Exit(0);
        }
        private void notifyIcon_DoubleClick(object sender, EventArgs e)
        {
            CallURL(RuntimeHelper.GetBaseUrl() + ServiceController.getRouteServices());
        }
        /// <summary>
        /// Opens a URL through the shell, so the operating system picks its default handler. A
        /// failure is only written to the console. The using statement disposes the Process object,
        /// not the launched browser.
        /// </summary>
        private void CallURL(string url)
        {
            using Process p = new Process();
            try
            {
                p.StartInfo.UseShellExecute = true;
                p.StartInfo.FileName = url;
                p.Start();
            }
            catch (Exception noBrowser)
            {
                System.Console.WriteLine(noBrowser.Message);
            }
        }

        /// <summary>
        /// It changes the icon of the system tray icon every timer interval.
        /// </summary>
        private void OnTimedEvent(Object? source, ElapsedEventArgs e)
        {
            // Stopping the timer during the swap keeps a late tick from running while an earlier
            // one is still changing the icon.
            timer.Stop();
            iconCounter++;
            // Wraps the counter around. For example, from 2 it becomes 3 and is reset to 0, so the
            // icons show in the order 1, 2, 0, 1.
            if (iconCounter >= 3)
            {
                iconCounter = 0;
            }
            notifyIcon.Icon = icons[iconCounter];
            timer.Start();
        }
    }
}
