/*
 * Runs a recurring clean-up that removes history and progress rows older than seven days and then
 * vacuums the progress database.
 */
using Communicator.Database;
using Communicator.Helper;
using System.Timers;

namespace Communicator.Models
{
    public class PurgeDataBaseTimer
    {
        /// <summary>
        /// The field is static, so creating another instance replaces the timer held here.
        /// </summary>
        private static System.Timers.Timer? timer;

        public PurgeDataBaseTimer(int interval)
        {
            // The interval is in milliseconds. AutoReset repeats the tick, and setting Enabled
            // starts the timer at once; each tick runs on a thread-pool thread.
            timer = new Timer(interval);
            // Hook up the Elapsed event for the timer. 
            timer.Elapsed += OnTimedEvent;
            timer.AutoReset = true;
            timer.Enabled = true;
        }

        private void OnTimedEvent(object? source, ElapsedEventArgs e)
        {
            // The cut-off is the string returned by DateTimeHelper, passed unchanged to both Purge
            // calls.
            string sevenDaysBefore = DateTimeHelper.GetSevenDaysBefore();

            HistoryDB historyDB = new HistoryDB();
            historyDB.Purge(sevenDaysBefore);

            ProgressDB progressDB = new ProgressDB();
            progressDB.Purge(sevenDaysBefore);
            progressDB.Vacuum();
        }
    }
}
