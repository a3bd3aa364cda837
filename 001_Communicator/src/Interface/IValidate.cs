namespace Communicator.Interface
{
    /// <summary>
    /// Checks whether a value may be changed.
    /// </summary>
    public interface IValidate
    {
        bool validate();
    }
}
