namespace Communicator.Database
{
    /// <summary>
    /// Settings from the "printplugin" section of print_ini.
    /// </summary>
    public class PrinterDB : SectionDB
    {
        public PrinterDB() : base("print_ini", new string[] { "printplugin" })
        {
        }
    }
}
