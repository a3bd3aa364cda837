using Communicator.Models;

namespace Communicator.Database
{
    /// <summary>
    /// Settings from the "crm" section of print_ini.
    /// </summary>
    public class CrmDB : SectionDB
    {
        public CrmDB() : base("print_ini", new string[] { "crm" })
        {
        }

        /// <summary>
        /// Returns null when no entry with this key exists.
        /// </summary>
        public ISectionModel? Get(string key)
        {
            return GetModelBySectionAndName("crm", key);
        }
    }
}
