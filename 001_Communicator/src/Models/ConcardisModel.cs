/*
 * Builds a "concardis" setting entry like CashModelConcardis, except that editable has no default
 * and must be passed.
 */
namespace Communicator.Models
{
    public class ConcardisModel : SectionModel, ISectionModel
    {
        public ConcardisModel(string name, string value, int editable)
        {
            this.name = name;
            this.value = value;
            this.section = "concardis";
            this.editable = editable;
        }
    }
}
