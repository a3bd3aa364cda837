/*
 * Plain data holder for a job's progress report: action, message, data, completed data and
 * progress value, together with server-side identifiers such as the server job ID and request ID.
 */
namespace Communicator.Models
{
    public class ProgressModel
    {
        public int jobID = 0;
        public string action = string.Empty;
        public string message = string.Empty;
        public string data = string.Empty;
        public string dataDone = string.Empty;
        public int progressValue = 0;
        public string ticketServerIP = string.Empty;
        public string wes = string.Empty;
        public string serverJobId = string.Empty;
        public int requestID;

        public ProgressModel() {}
    }
}
