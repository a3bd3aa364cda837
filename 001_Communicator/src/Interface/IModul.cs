namespace Communicator.Interface
{
    /// <summary>
    /// A module that the connector starts itself; the result is the text for the caller.
    /// </summary>
    public interface IModul
    {
        string StartModul();
    }
}
