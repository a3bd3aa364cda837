namespace Communicator.Models
{
    public class WindowsModel : SectionModel
    {
        /// <summary>
        /// It creates a new instance of the WindowsModel class
        /// </summary>
        /// <param name="name">The name of the setting.</param>
        /// <param name="value">The value of the setting.</param>
        /// <param name="editable">This property  indicates, that the Parameter can be edited in the configuration</param>
        public WindowsModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "windows";
            this.editable = editable;
        }
    }
}
