namespace Communicator.Database
{
    /// <summary>
    /// Settings from the "windows" section of print_ini.
    /// </summary>
    public class WindowsDB : SectionDB
    {
        public WindowsDB() : base("print_ini", new string[] { "windows" })
        {
        }
    }
}
