/*
 * Passes "print_ini" and three section names to the SectionDB base.
 */
namespace Communicator.Database
{
    public class CashDB : SectionDB
    {
        public CashDB() : base("print_ini", new string[] { "terminal", "opi", "concardis" })
        {
        }
    }
}
