namespace Communicator.Models
{
    /**
     * @param String name
     * @param String value
     * @param int editable   0 -> fixed; 1 -> changeable
     */
    public class CacheModel : SectionModel, ISectionModel
    {
        public CacheModel()
        {
        }

        /// <summary>
        /// The section is always "cache". The editable default of 1 makes the entry changeable.
        /// </summary>
        public CacheModel(string name, string value, int editable = 1)
        {
            this.name = name;
            this.value = value;
            this.section = "cache";
            this.editable = editable;
        }
    }
}
