/*
 * Passes "print_ini" and the single section "cashopener" to SectionDB.
 */
namespace Communicator.Database
{
    public class CashOpenerDB : SectionDB
    {
        public CashOpenerDB() : base("print_ini", new string[] { "cashopener" })
        {
        }
    }
}
