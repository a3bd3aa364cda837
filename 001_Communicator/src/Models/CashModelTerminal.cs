/*
 * Builds a setting entry fixed to section "terminal"; for it, ValidationHelper accepts only the
 * name "terminaltype".
 */
namespace Communicator.Models
{
    public class CashModelTerminal : SectionModel
    {
        public CashModelTerminal(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "terminal";
            this.editable = editable;
        }
    }
}
