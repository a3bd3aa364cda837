using System;
using System.Timers;
using Communicator.Database;
using Communicator.Helper;
using Microsoft.Extensions.Logging;

namespace Communicator.Models
{
    /// <summary>
    /// Walker class is a class that handles the worker for handling open requests.
    /// The class consists of the following methods:
    /// OnTimedEvent - Timer Callback Method
    /// TestOpenRequests - Test open requests from database
    /// </summary>
    public class Walker
    {
        private static System.Timers.Timer timer;
        private readonly ILogger logger;

        public Walker(int interval, ILogger logger)
        {
            timer = new System.Timers.Timer(interval);
            timer.Elapsed += OnTimedEvent;
            timer.AutoReset = true;
            timer.Enabled = true;
            this.logger = logger;
        }

        /// <summary>
        /// Timer Callback Method
        /// </summary>
        private void OnTimedEvent(Object source, ElapsedEventArgs e)
        {
            timer.Enabled = false;
            try
            {
                TestOpenRequests();
            }
            finally
            {
                timer.Enabled = true;
            }
        }

        /// <summary>
        /// If there is a request in the queue, and the module that handles the request is not
        /// running, then start the module
        /// </summary>
        private void TestOpenRequests()
        {
            RequestDB db = new RequestDB();
            RequestModel? requestModel = db.GetFirstOpenRequest();
            if (requestModel == null)
            {
                return;
            }

            ModulesDB moduleDB = new ModulesDB();
            ModulesModel? moduleModel = moduleDB.GetModuleByAction(requestModel.action);
            if (moduleModel == null)
            {
                return;
            }

            if (moduleModel.IsRunning())
            {
                return;
            }
            logger.LogInformation("Worker starting module:{action}", requestModel.action);
            RequestWorker worker = new RequestWorker(logger);
            string progName = requestModel.GetModulNameForAction(requestModel.action);
            worker.StartLocalProgram(progName, requestModel);
        }
    }
}
