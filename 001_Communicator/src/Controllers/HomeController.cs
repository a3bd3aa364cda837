using Communicator.Database;
using Communicator.Helper;
using Communicator.Models;
using Microsoft.AspNetCore.Mvc;

namespace Communicator.Controllers
{
    /// <summary>
    /// The status page, the history page and the upload of an INI configuration.
    /// </summary>
    public class HomeController : Controller
    {
        private const long UPLOAD_SIZE_LIMIT = 1024 * 1024;
        private readonly ILogger<HomeController> logger;

        public HomeController(ILogger<HomeController> logger)
        {
            this.logger = logger;
        }

        public static string getRouteHome()
        {
            return "/";
        }

        public static string getRouteHistory()
        {
            return "/Home/History";
        }

        public IActionResult Index()
        {
            var request = RequestWorker.GetFirstBlockedRequest();
            var model = new ActionViewModel();
            model.text = request == null
                ? "No request in progress."
                : "Request " + request.tid + " (" + request.action + ") in progress since " + DateTimeHelper.GetFormatedDateTimeString(request.dateStart) + ".";
            return View(model);
        }

        public IActionResult History()
        {
            return View(new HistoryDB().GetList());
        }

        /// <summary>
        /// Takes a request of the web page: "action" names what to do, the other parameters go
        /// with it. A module action is queued for the Walker, "register" registers the update
        /// server and "kobcrm" starts the CRM export.
        /// </summary>
        [ActionName("request")]
        public IActionResult HandleRequest()
        {
            var parameters = new Dictionary<string, string>();
            foreach (var pair in Request.HasFormContentType ? Request.Query.Concat(Request.Form) : Request.Query)
            {
                parameters[pair.Key] = pair.Value.ToString();
            }
            string action = parameters.GetValueOrDefault("action", string.Empty);

            if (action == RequestModel.REQUEST_MOD_REGISTER)
            {
                int.TryParse(parameters.GetValueOrDefault("formID"), out int formID);
                var register = new RegisterUpdateServer(formID, parameters.GetValueOrDefault("registerKey", string.Empty), parameters.GetValueOrDefault("returnURL", string.Empty));
                int states = register.Register();
                return Redirect(states == RegisterUpdateServer.NO_ERROR ? register.GetSuccessResultURL() : register.GetErrorResultURL(states));
            }
            if (action == RequestModel.REQUEST_MOD_CRM)
            {
                return Content(new Crm(parameters.GetValueOrDefault("customerId", string.Empty), logger).StartModul());
            }

            var request = new RequestModel(DateTimeHelper.GetDateTimeString(), string.Empty, action, RequestModel.ACTION_STATE_OPEN,
                string.Concat(parameters.Select(p => p.Key + "=" + p.Value + "\r\n")), string.Empty);
            if (request.GetModulNameForAction(action) == string.Empty)
            {
                return BadRequest("unknown action " + action);
            }
            return Content("tid=" + new RequestDB().Add(request));
        }

        /// <summary>
        /// Imports an uploaded .ini configuration and writes it out to communicator.ini.
        /// </summary>
        [HttpPost]
        public async Task<IActionResult> Upload(IFormFile file)
        {
            var model = new ActionViewModel { text = "The file was not imported." };
            byte[] content = file == null ? new byte[0] : await FileValidationHelper.ProcessFormFile(file, logger, new string[] { ".ini" }, UPLOAD_SIZE_LIMIT);
            if (content.Length > 0)
            {
                IniFileReader reader = new IniFileReader();
                reader.readIniFile(content);
                reader.importConfiguration();
                FileHelper.WriteIniFile();
                model.text = "The configuration was imported.";
            }
            return View("Index", model);
        }
    }
}
