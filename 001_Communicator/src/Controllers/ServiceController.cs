using Communicator.Database;
using Microsoft.AspNetCore.Mvc;

namespace Communicator.Controllers
{
    /// <summary>
    /// The services page: the devices that the modules found.
    /// </summary>
    public class ServiceController : Controller
    {
        public static string getRouteServices()
        {
            return "/Service";
        }

        public IActionResult Index()
        {
            return View(new DevicesDB().GetList());
        }
    }
}
