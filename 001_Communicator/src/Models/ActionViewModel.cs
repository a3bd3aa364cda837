using Communicator.Controllers;
using System.ComponentModel.DataAnnotations;

namespace Communicator.Models
{
    /// <summary>
    /// Carries one status text to a view.
    /// </summary>
    public class ActionViewModel
    {

        /**
         * containts status text for any section
         */
        public string text { get; set; }

        /**
         * initialization
         */
        public ActionViewModel()
        {
        }
    }




}
