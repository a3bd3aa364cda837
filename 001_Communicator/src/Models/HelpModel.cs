/*
 * Picks one of two help addresses per topic, local settings or printer, from the current thread's
 * culture name. A name starting with "de" gets the first address. Any other culture, including the
 * invariant culture with its empty name, gets the second.
 */
using System.Threading;

namespace Communicator.Models
{
    public class HelpModel
    {
        public HelpModel()
        {
        }

        public string getLocalHelpURL()
        {
            string cultureName = Thread.CurrentThread.CurrentCulture.Name;
            if (cultureName.StartsWith("de")) {
                return "https://help.example/pub/ticketing/index.html?library=library.txt&show=group!GR_9E02C162BCFE4D8E8020B9548FC5F8B6";
            }
            return "https://help.example/pub/ticketing/index.html?library=library.txt&show=group!GR_A9640E9D36DBF198";
        }

        public string getPrinterHelpURL()
        {
            string cultureName = Thread.CurrentThread.CurrentCulture.Name;
            if (cultureName.StartsWith("de")) {
                return "https://help.example/pub/ticketing/index.html?library=library.txt&show=group!GR_5FDA4A5B35C40CAB";
            }
            return "https://help.example/pub/ticketing/index.html?library=library.txt&show=group!GR_4C9E267651F3DF85";
        }
    }
}
