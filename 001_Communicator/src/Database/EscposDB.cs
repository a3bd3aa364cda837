namespace Communicator.Database
{
    /// <summary>
    /// Settings from the "escpos" section of print_ini.
    /// </summary>
    public class EscposDB : SectionDB
    {
        public EscposDB() : base("print_ini", new string[] { "escpos" })
        {
        }
    }
}
