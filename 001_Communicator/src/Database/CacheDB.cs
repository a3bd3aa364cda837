/*
 * Binds a SectionDB to the "cache" section of "print_ini" and looks up one entry in it by key.
 */
using Communicator.Models;

namespace Communicator.Database
{
    public class CacheDB : SectionDB, ISectionDB
    {
        public CacheDB() : base("print_ini", new string[] { "cache" })
        {
        }

        public ISectionModel? Get(string key)
        {
            return GetModelBySectionAndName("cache", key);
        }
    }
}
