using Communicator.Models;

namespace Communicator.Database
{
    /// <summary>
    /// A table class that stores the pairs of INI sections.
    /// </summary>
    public interface ISectionDB
    {
        void Add(ISectionModel model, bool overwriteFixed);
    }
}
