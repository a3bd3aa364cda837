/*
 * Builds a setting entry fixed to section "concardis", the same section ConcardisModel uses;
 * editable defaults to 1.
 */
namespace Communicator.Models
{
    public class CashModelConcardis : SectionModel, ISectionModel
    {
        public CashModelConcardis(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "concardis";
            this.editable = editable;
        }
    }
}
