/*
 * Plain data holder for one log record of a job: its action, message, data, completed data and a
 * progress value.
 */
using System;

namespace Communicator.Models
{
    public class LogModel
    {
        public int tid = 0;
        public int jobID = 0;
        public int progressValue = 0;
        public string action = String.Empty;
        public string message = String.Empty;
        public string data = String.Empty;
        public string dataDone = String.Empty;

        public LogModel() {}
    }
}
