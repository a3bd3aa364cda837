/*
 * Plain data holder for one device's attributes: an integer tid and priority, plus string fields
 * that start empty rather than null.
 */
namespace Communicator.Models
{
    public class DevicesModel
    {
        /**
         * all device attribues
         */
        public int tid;
        public string type = string.Empty;
        public string vendor = string.Empty;
        public string product = string.Empty;
        public string port = string.Empty;
        public string description = string.Empty;
        public int priority;
    }
}
