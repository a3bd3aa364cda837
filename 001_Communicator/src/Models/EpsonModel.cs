/*
 * Internal setting entry fixed to section "epson", which ValidationHelper checks against the
 * escpos name list.
 */
namespace Communicator.Models
{
    internal class EpsonModel : SectionModel
    {
        public EpsonModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "epson";
            this.editable = editable;
        }
    }
}
