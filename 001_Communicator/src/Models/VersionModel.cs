using System.Text;
using Communicator.Helper;

namespace Communicator.Models
{
    /// <summary>
    /// It returns the version of the application.
    /// </summary>
    public class VersionModel
    {
        /* It's a constant that defines the key used to store the schema version in the database. */
        public const string SCHEMA_VERSION_KEY = "SCHEMA_VERSION";
        /* A constant that defines the major version of the application. */
        public const int APP_VERSION_MAJOR = 1;

        /* A constant that defines the minor version of the application. */
        public const int APP_VERSION_MINOR = 0;
        /* A constant that defines the revision number of the application. */
        public const int APP_VERSION_REVISION = 23;
        /* A constant that defines the build number of the application. */
        public const int APP_VERSION_BUILD = 0;
        /* This is a constant that defines the service pack level of the application. */
        public const string SERVICE_PACK = "SP00";
        /* A constant that defines the current patch level of the application. */
        public const string PATCH_LEVEL = "PL10";
        /* A constant that defines the suffix of the application. */
        public const string APP_VERSION_SUFFIX = "";
        /* A constant that defines the company name. */
        public const string COMPANY = "Fabrikam";
        /* Defining a constant that defines the product name. */
        public const string PRODUCT_NAME = "Fabrikam Event Ticketing local connector";
        public string name = string.Empty;
        public string value = string.Empty;
        public string date = string.Empty;

        public VersionModel()
        {
        }

        /// <summary>
        /// It creates a new version entry with the given name and value, dated now
        /// </summary>
        /// <param name="name">The name of the entry.</param>
        /// <param name="value">The value of the entry.</param>
        public VersionModel(string name, string value)
        {
            this.name = name;
            this.value = value;
            this.date = DateTimeHelper.GetDateTimeString();
        }

        /// <summary>
        /// This function returns a string that contains the suffix of the application version number.
        /// </summary>
        /// <returns>
        /// The version suffix plus two spaces.
        /// </returns>
        public static string getSuffixString()
        {
            return VersionModel.APP_VERSION_SUFFIX + "  ";
        }

        /// <summary>
        /// It returns a string that contains the product name, service pack, patch level, and the
        /// version suffix
        /// </summary>
        /// <returns>
        /// The application version string.
        /// </returns>
        public static string getAppVersionString()
        {
            StringBuilder appVersion = new StringBuilder();
            appVersion.Append(VersionModel.PRODUCT_NAME);
            appVersion.Append(" ");
            appVersion.Append(VersionModel.APP_VERSION_MAJOR);
            appVersion.Append(".");
            appVersion.Append(VersionModel.APP_VERSION_MINOR);
            appVersion.Append(" ");
            appVersion.Append(VersionModel.SERVICE_PACK);
            appVersion.Append(" ");
            appVersion.Append(VersionModel.PATCH_LEVEL);
            appVersion.Append(" (Build ");
            appVersion.Append(VersionModel.APP_VERSION_REVISION);
            appVersion.Append(") ");
            appVersion.Append(VersionModel.APP_VERSION_SUFFIX);
            return appVersion.ToString();
        }
        /// <summary>
        /// It returns a string that contains the application version number
        /// </summary>
        /// <returns>
        /// The application version number as a string.
        /// </returns>
        public static string getAppVersionNumber()
        {
            StringBuilder appVersion = new StringBuilder();
            appVersion.Append(VersionModel.APP_VERSION_MAJOR);
            appVersion.Append(".");
            appVersion.Append(VersionModel.APP_VERSION_MINOR);
            appVersion.Append(".");
            appVersion.Append(VersionModel.APP_VERSION_REVISION);
            appVersion.Append(".");
            appVersion.Append(VersionModel.APP_VERSION_BUILD);
            return appVersion.ToString();
        }
        /// <summary>
        /// This function returns the major version number of the application
        /// </summary>
        /// <returns>
        /// The Major version.
        /// </returns>
        public static int getMajorVersion()
        {
            return VersionModel.APP_VERSION_MAJOR;
        }
        /// <summary>
        /// This function returns the minor version number of the application
        /// </summary>
        /// <returns>
        /// The Minor version.
        /// </returns>
        public static int getMinorVersion()
        {
            return VersionModel.APP_VERSION_MINOR;
        }
        /// <summary>
        /// It returns the revision version number of the application
        /// </summary>
        /// <returns>
        /// The Revision version.
        /// </returns>
        public static int getRevisionVersion()
        {
            return VersionModel.APP_VERSION_REVISION;
        }
        /// <summary>
        /// It returns a string that contains the application version number
        /// </summary>
        /// <returns>
        /// The application version string.
        /// </returns>
        public static string getUIVersionString()
        {
            return VersionModel.APP_VERSION_SUFFIX + getAppVersionString() + " (c) 2008 - " + DateTimeHelper.GetCurrentYear();
        }
    }
}
