/*
 * Section entry for special printers, placed either in the plain "specialprinter" section or in
 * one of the numbered sections "specialprinter0" to "specialprinter9".
 */
namespace Communicator.Models
{
    public class SpecialPrinterModel : SectionModel
    {
        /// <summary>
        /// Create SpecialPrinterModel
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="number">number of SpecialPrinter [0 - 9]</param>
        /// <param name="editable"></param>
        public SpecialPrinterModel(string name, string value, int number, int editable = 1) : base()
        {
            // A number outside 0 to 9 leaves every field at its default, giving an empty section,
            // name and value.
            if (number >= 0 && number <= 9)
            {
                this.name = name;
                this.value = value;
                section = "specialprinter" + number;
                this.editable = editable;
            }
        }

        /// <summary>
        /// A call with three arguments binds to this overload, so its third argument is editable,
        /// not a printer number; SectionFactory passes four arguments for the numbered sections.
        /// </summary>
        public SpecialPrinterModel(string name, string value, int editable): base()
        {
            this.name = name;
            this.value = value;
            section = "specialprinter";
            this.editable = editable;
        }
    }
}
