/*
 * Section entry fixed to the "local" section, which SectionFactory pairs with SettingsDB.
 */
namespace Communicator.Models
{
    public class SettingsModel : SectionModel, ISectionModel
    {
        public SettingsModel(): base() { }

        public SettingsModel(string name, string value, int editable): base()
        {
            this.name = name;
            this.value = value;
            this.section = SECTION_LOCAL;
            this.editable = editable;
        }
    }
}
