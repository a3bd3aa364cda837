/*
 * Builds a setting entry fixed to section "opi", which ValidationHelper checks against
 * ALLOWED_OPI_NAME.
 */
namespace Communicator.Models
{
    public class CashModelOpi : SectionModel
    {
        public CashModelOpi(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "opi";
            this.editable = editable;
        }
    }
}
