namespace Communicator.Models
{
    /// <summary>
    /// The section is always "crm". Its names must be in ALLOWED_CRM_NAME to be changed.
    /// </summary>
    public class CrmModel : SectionModel, ISectionModel
    {
        public CrmModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "crm";
            this.editable = editable;
        }
    }
}
