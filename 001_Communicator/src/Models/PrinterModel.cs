/*
 * Section entry whose section is fixed to "printplugin", the same name SectionFactory uses to
 * build it.
 */
namespace Communicator.Models
{
    public class PrinterModel : SectionModel, ISectionModel
    {
        public PrinterModel(string name, string value, int editable = 1): base()
        {
            this.section = "printplugin";
            this.name = name;
            this.value = value;
            this.editable = editable;
        }
    }
}
