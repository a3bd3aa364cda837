namespace Communicator.Database
{
    /// <summary>
    /// Settings from the "epson" section of print_ini.
    /// </summary>
    public class EpsonDB : SectionDB
    {
        public EpsonDB() : base("print_ini", new string[] { "epson" })
        {
        }
    }
}
