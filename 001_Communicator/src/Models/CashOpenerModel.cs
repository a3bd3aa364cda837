/*
 * Builds a setting entry fixed to section "cashopener"; ValidationHelper accepts the names "type"
 * and "port" there, and editable defaults to 1.
 */
namespace Communicator.Models
{
    public class CashOpenerModel : SectionModel, ISectionModel
    {
        public CashOpenerModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "cashopener";
            this.editable = editable;
        }
    }
}
