/*
 * Plain data holder for one history row: an integer tid and request id, plus date, action, request
 * and result strings that start empty rather than null.
 */
namespace Communicator.Models
{
    public class HistoryModel
    {
        public int tid;
        public int requestID;
        public string dateRequest = string.Empty;
        public string dateStart = string.Empty;
        public string dateDone = string.Empty;
        public string action = string.Empty;
        public string request = string.Empty;
        public string result = string.Empty;

        public HistoryModel()
        {
        }
    }
}
