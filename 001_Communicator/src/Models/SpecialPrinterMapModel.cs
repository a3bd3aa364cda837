/*
 * Section entry fixed to the "specialprintermap" section; editable defaults to 1.
 */
namespace Communicator.Models
{
    public class SpecialPrinterMapModel : SectionModel
    {
        public SpecialPrinterMapModel(string name, string value, int editable = 1) : base()
        {
            this.name = name;
            this.value = value;
            section = "specialprintermap";
            this.editable = editable;
        }
    }
}
