namespace Communicator.Models
{
    /**
     * interface all Model-Classes
     */
    public interface ISectionModel
    {
        /// <summary>
        /// Section and name are the keys that ValidationHelper checks against its allow-lists.
        /// </summary>
        void SetSection(string section);
        string GetSection();
        void SetName(string name);
        string GetName();
        void SetValue(string value);
        string GetValue();
        /// <summary>
        /// Implementations document 0 as fixed and 1 as changeable.
        /// </summary>
        void SetEditable(int editable);
        int GetEditable();

        /**
         * value can be decrypted
         */
        void SetValueDecrypted(string name, string value);

        /**
         * value should encrypt
         */
        string GetValueEncrypted();

        /**
         * value is save
         */
        bool IsSecure();

        /**
         * all secure fields: key names whose values are stored encrypted, in any section
         */
        public static readonly string[] SECURE_FIELDS = new string[] { "proxyPassword", "proxypwd", "PASSWD", "BASE", "CRM", "MURL", "BACKEND_PASS", "SURL", "PIN", "DEVICE_AUTH_KEY" };
    }
}
