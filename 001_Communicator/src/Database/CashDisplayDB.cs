/*
 * Passes "print_ini" and the single section "cashdisplay" to SectionDB.
 */
namespace Communicator.Database
{
    public class CashDisplayDB : SectionDB
    {
        public CashDisplayDB() : base("print_ini", new string[] { "cashdisplay" })
        {
        }
    }
}
