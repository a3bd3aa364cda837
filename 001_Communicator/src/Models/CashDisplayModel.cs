/*
 * Builds a setting entry whose section is always "cashdisplay"; editable defaults to 1, and the
 * parameterless constructor sets nothing.
 */
namespace Communicator.Models
{
    public class CashDisplayModel : SectionModel, ISectionModel
    {
        public CashDisplayModel()
        {
        }

        public CashDisplayModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "cashdisplay";
            this.editable = editable;
        }
    }
}
