/*
 * Plain data holder describing a module: its name, action, path, layout strings, version, type and
 * running state.
 */
namespace Communicator.Models
{
    public class ModulesModel
    {
        public int tid = 0;
        public int version = 0;
        public int waitForAnswer = 0;
        public int prozessID = 0;
        public int typ = 0;

        /// <summary>
        /// A module counts as running when a process ID above zero is set or the time stamp is
        /// non-empty; either one alone is enough.
        /// </summary>
        public bool IsRunning()
        {
            return (prozessID > 0) || (timeStamp != "");
        }

        public string name = string.Empty;
        public string action = string.Empty;
        public string path = string.Empty;
        public string timeStamp = string.Empty;
        public string answerLayout = string.Empty;
        public string startLayout = string.Empty;
        public string progressLayout = string.Empty;

        public ModulesModel() {}
    }
}
