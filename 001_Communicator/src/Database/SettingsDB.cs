namespace Communicator.Database
{
    /// <summary>
    /// The "local" section, kept in its own settings table.
    /// </summary>
    public class SettingsDB : SectionDB
    {
        public SettingsDB() : base("settings", new string[] { "local" })
        {
        }
    }
}
