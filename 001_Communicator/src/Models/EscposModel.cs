/*
 * Builds a setting entry fixed to section "escpos"; ValidationHelper accepts port, dpi, startadj
 * and stopadj there.
 */
namespace Communicator.Models
{
    public class EscposModel : SectionModel
    {
        public EscposModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "escpos";
            this.editable = editable;
        }
    }
}
