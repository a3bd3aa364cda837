namespace Communicator.Database
{
    /// <summary>
    /// The special printer sections of print_ini: all of them, or only the given ones.
    /// </summary>
    public class SpecialPrinterDB : SectionDB
    {
        public SpecialPrinterDB() : base("print_ini", new string[] {
            "specialprinter", "specialprintermap",
            "specialprinter0", "specialprinter1", "specialprinter2", "specialprinter3", "specialprinter4",
            "specialprinter5", "specialprinter6", "specialprinter7", "specialprinter8", "specialprinter9" })
        {
        }

        public SpecialPrinterDB(string[] sections) : base("print_ini", sections)
        {
        }
    }
}
