namespace Communicator.Interface
{
    /// <summary>
    /// Marks the classes that talk to the update server.
    /// </summary>
    public interface IUpdater
    {
    }
}
