/*
 * Section entry fixed to the plain "specialprinter" section, visible only within this assembly.
 */
namespace Communicator.Models
{
    internal class SpecialPrinterInPrinterModel : SectionModel
    {
        public SpecialPrinterInPrinterModel(string name, string value, int editable = 1) : base()
        {
            this.section = "specialprinter";
            this.name = name;
            this.value = value;
            this.editable = editable;
        }
    }
}
