using Communicator.Database;
using Communicator.Models;

namespace Communicator.Helper
{
    public class RequestWorker
    {
        private readonly ILogger logger;
        public RequestWorker(ILogger logger)
        {
            this.logger = logger;
        }

        /// <summary>
        /// Writes the request to the shared ini file, launches the named module with the ini path
        /// and request tid as arguments, waits for it to end, then rewrites the ini file.
        /// </summary>
        public bool StartLocalProgram(string modulName, RequestModel request)
        {
            // A null name is not caught here and reaches Path.Combine.
            if (modulName == string.Empty)
            {
                logger.LogError("Try to start unknown module");
                return false;
            }

            FileInfo fi;
            // Modules are resolved under the process's current working directory, not the
            // application's base directory.
            var modPath = Path.Combine(Directory.GetCurrentDirectory(), "Modules", modulName);
            var iniPath = FileHelper.iniFile;

            // The ini file is written before the checks below, so it is filled even when the
            // module turns out to be missing.
            FileHelper.WriteIniFile(false, request);

            // check if the module path exists
            try {
                 fi = new FileInfo(modPath);
            } catch (Exception) {
                fi = null;
            }

            if (fi == null || !fi.Exists) 
            {
                logger.LogError("The file cannot be found: {modpath}", modPath);
                return false;
            }

            // Check if the Ini File exists
            fi = new FileInfo(iniPath);
            if (!fi.Exists) 
            {
                logger.LogError("Ini file not found in \"{iniPath}\"", iniPath);
                return false;
            }

            bool result;
            try
            {
                using var modProcess = new System.Diagnostics.Process();
                modProcess.StartInfo.FileName = modPath;
                modProcess.StartInfo.ArgumentList.Add(iniPath);
                modProcess.StartInfo.ArgumentList.Add(request.tid.ToString());
                // The result only reports whether a process was launched.
                result = modProcess.Start();
                // important, other wise the modul may reads a empty file
                modProcess.WaitForExit();
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Failed to start {modPath}", modPath);
                result = false;
            }

            // This second write runs on every path after the launch attempt, including a failed
            // start, so the ini file does not keep the request data.
            FileHelper.WriteIniFile(true, null);

            return result;
        }

        /// <summary>
        /// Moves a request into the history with the given message as its result, then deletes it
        /// from the queue; an unknown id is silently ignored.
        /// </summary>
        public static void EndRequest(int requestId, string message)
        {
            var requestDB = new RequestDB();
            var request = requestDB.Get(requestId);
            if(request == null)
            {
                return;
            }

            var historyModel = new HistoryModel();
            historyModel.dateRequest = request.dateRequest;
            historyModel.dateStart = request.dateStart;
            historyModel.dateDone = DateTimeHelper.GetDateTimeString();
            historyModel.action = request.action;
            historyModel.request = request.request;
            historyModel.result = message;
            historyModel.requestID = request.tid;

            var historyDB = new HistoryDB();
            historyDB.AddHistory(historyModel);
            // The history row is added before the delete, so a failure between the two leaves the
            // request both queued and in the history rather than lost.
            requestDB.Delete(requestId);
        }


        /// <summary>
        /// Returns the first request that RequestDB reports as working, or null.
        /// </summary>
        public static RequestModel? GetFirstBlockedRequest()
        {
            RequestDB requestDB = new RequestDB();
            return requestDB.GetFirstWorkingRequest();
        }
    }
}
