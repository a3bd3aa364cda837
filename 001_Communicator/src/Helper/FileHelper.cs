using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using Communicator.Database;
using Communicator.Models;
using Serilog;

namespace Communicator.Helper
{
    public static class FileHelper
    {
        /* It's a variable that is going to be used to store the path of the configuration file. */
        public static string iniFile;
        /// <summary>
        /// It takes the configuration from the database and exports it to a file
        /// </summary>
        /// <param name="exportSecure">If true, the database will be exported in a secure way.</param>
        public static void WriteIniFile(bool exportSecure = true,RequestModel? request = null)
        {
            /* Checking if the iniFile is null, if it is, it will try to get the path of the iniFile. If it
            fails, it will log the error and stop the application. */
            if (iniFile == null)
            {
                try
                {
                    iniFile = Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "communicator.ini");
                }
                catch (Exception)
                {
                    Log.Error("Application path is not avalible to store configuration file");
                    RuntimeHelper.StopApplication();
                }
            }

            /* Creating a new instance of the StringBuilder class. */
            StringBuilder content = new StringBuilder();

            /* Creating a new instance of the SettingsDB class. */
            SettingsDB db = new SettingsDB();
            List<ISectionModel> settings = db.GetList();
            string charset = string.Empty;
            if (request != null && request.action.Equals("print"))
            {
                charset = request.getRequestProperty("charset");
            }
            content = AddFileContentFromList(settings, content, exportSecure);
            content.Append(Environment.NewLine);
            SectionDB sectionDB = new SectionDB("print_ini", new string[]{
                "escpos","windows","terminal","printplugin",
                "crm","concardis","cashopener","cashdisplay",
                "cache","opi","specialprinter","specialprintermap",
                "specialprinter0","specialprinter1","specialprinter2","specialprinter3",
                "specialprinter4","specialprinter5","specialprinter6","specialprinter7",
                "specialprinter8","specialprinter9"});
            settings = sectionDB.GetList();
            if (charset != string.Empty)
            {
                foreach (ISectionModel setting in settings)
                {
                    if (setting.GetName().Equals("charset"))
                    {
                        setting.SetValue(charset);
                    }
                }
            }
            content = AddFileContentFromList(settings, content, exportSecure);
            content.Append(Environment.NewLine);
            content.Append("[module]");
            content.Append(Environment.NewLine);
            string valueDebug = GetDebugValueFromConfiguration();
            if (valueDebug != string.Empty)
            {
                content.Append($"debug={valueDebug}");
                content.Append(Environment.NewLine);
            }
            FontDB fontDB = new FontDB();
            FontModel fonts = fontDB.GetFonts();
            content.Append("[fonts]");
            content.Append(Environment.NewLine);
            foreach (KeyValuePair<string, string> entry in fonts.fonts)
            {
                content.Append(entry.Key);
                content.Append("=");
                if (entry.Key[0] == 's')
                {
                    content.Append(Path.Combine(GetSystemFontsPath(), fonts.GetFileName(entry.Key)));
                }
                else
                {
                    content.Append(Path.Combine(GetFreeFontsPath(), fonts.GetFileName(entry.Key)));
                }
                content.Append(Environment.NewLine);
            }

            if (content.Length == 0)
            {
                Log.Error("Error while creating ini configuration file, content is empty");
                RuntimeHelper.StopApplication();
                return;
            }

            /* Writing the content to the file. */
            try
            {
                using (StreamWriter outputFile = new StreamWriter(iniFile))
                {
                    outputFile.Write(content.ToString());
                    Log.Information("Configuration wrote configuration file to: " + FileHelper.iniFile);
                }
            }
            catch (Exception e)
            {
                /* Logging the error and stopping the application. */
                Log.Error("Error while writing ini configuration file " + iniFile + " " + e.Message);
                RuntimeHelper.StopApplication();
            }
        }

        /// <summary>
        /// It takes a string (the released date) and returns a string (the update file name)
        /// </summary>
        /// <param name="releasedDate">The date of the release of the update.</param>
        /// <returns>
        /// The path of the extracted update file.
        /// </returns>
        internal static string GetExtractedFileName(string releasedDate)
        {
            /* Creating a file name for the update. */
            string updateFileName = "FabrikamETLSetup_" + releasedDate + ".exe";
            /* Returning the path of the update file. */
            return Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "update", updateFileName);
        }

        /// <summary>
        /// It returns the path of the temporary configuration file for the given release.
        /// </summary>
        /// <param name="releasedDate">The date of the release of the update.</param>
        /// <returns>
        /// the path to the configuration file in the update folder.
        /// </returns>
        internal static string GetTmpConfigurationFileName(string releasedDate)
        {
            if (releasedDate == null)
            {
                return string.Empty;
            }
            return Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "update", "communicator_" + releasedDate + ".ini");
        }

        /// <summary>
        /// Adds the content of the list of settings to the given content
        /// </summary>
        private static StringBuilder AddFileContentFromList(List<ISectionModel> list, StringBuilder content, bool exportSecure)
        {
            string lastSection = string.Empty;
            foreach (ISectionModel item in list)
            {
                if (lastSection != item.GetSection())
                {
                    content.Append("[");
                    content.Append(item.GetSection());
                    content.Append("]");
                    content.Append(Environment.NewLine);
                    lastSection = item.GetSection();
                }
                string tmpValue = item.GetValue();
                if (exportSecure && ISectionModel.SECURE_FIELDS.Contains(item.GetName()))
                {
                    tmpValue = SecurityHelper.EncryptString(item.GetValue());
                }
                content.Append(item.GetName());
                content.Append("=");
                content.Append(tmpValue);
                content.Append(Environment.NewLine);
            }
            return content;
        }

        /// <summary>
        /// Delete a file from the file system
        /// </summary>
        /// <param name="file">The full path to the file you want to delete.</param>
        public static void DeleteFile(string? file)
        {
            if (file == null || file == string.Empty)
            {
                return;
            }
            if(!File.Exists(file))
            {
                return;
            }
            bool deleted = false;
            for (int i = 0; i < 10; i++)
            {
                try
                {
                    GC.Collect(GC.MaxGeneration, GCCollectionMode.Default, blocking: true);
                    GC.WaitForPendingFinalizers();
                    File.Delete(file);
                    deleted = true;
                }
                catch (Exception e)
                {
                    Log.Error(e, "Error while delete the give file:'" + file + "' " + (i + 1) + " Try!");
                }
                if (deleted)
                {
                    break;
                }
                Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Returns the value of the debug key if it is set to yes, empty string otherwise
        /// </summary>
        /// <returns>
        /// The value of the debug key if it is yes, empty string otherwise.
        /// </returns>
        private static string GetDebugValueFromConfiguration()
        {
            string? debugValue = Program.config["debug"];
            if (debugValue != null && debugValue.ToLower().Equals("yes"))
            {
                return "yes";
            }
            return string.Empty;
        }

        /// <summary>
        /// Transforms binary data to a numeric code
        /// </summary>
        /// <param name="data">Binary data</param>
        /// <returns>
        /// Numcoded data.
        /// </returns>
        public static string TransformBinaryToNumcoded(byte[] data)
        {
            var tmp = new StringBuilder();
            for (int i = 0; i < data.Length; i++)
            {
                int val = data[i];
                int hundreds = val / 100;
                val -= (hundreds * 100);
                int tens = val / 10;
                val -= (tens * 10);
                int ones = val;
                tmp.Append(hundreds);
                tmp.Append(tens);
                tmp.Append(ones);
            }
            return tmp.ToString();
        }

        /// <summary>
        /// It takes a file path as a string, and then it creates a new DirectoryInfo object for that file
        /// path
        /// </summary>
        /// <param name="filePath">The path to the directory you want to set permissions for.</param>
        /// <returns>
        /// A boolean value.
        /// </returns>
        public static bool SetFilePermissions(string filePath)
        {
            bool success = true;
            try
            {
                var dirInfo = new DirectoryInfo(filePath);
                var security = dirInfo.GetAccessControl();
                var everyone = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
                var rule = new FileSystemAccessRule(everyone, FileSystemRights.ReadAndExecute, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow);
                security.AddAccessRule(rule);
                dirInfo.SetAccessControl(security);
            }
            catch (Exception e)
            {
                Log.Error(e, "Can't set file permissions for file {FilePath}", filePath);
                success = false;
            }
            return success;
        }
        
        /// <summary>
        /// It returns the name of the database file that we're going to use
        /// </summary>
        /// <returns>
        /// The database name.
        /// </returns>
        internal static string GetDataBaseName()
        {
            string? dbName = Program.config["databaseName"];
            if (dbName == null)
            {
                dbName = "ET-local.db";
            }
            return dbName;
        }

        /// <summary>
        /// It returns the path to the database file
        /// </summary>
        /// <returns>
        /// The path to the database file.
        /// </returns>
        internal static string GetDataBasePath()
        {
            return Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), GetDataBaseName());
        }

        /// <summary>
        /// Returns the path to the update folder
        /// </summary>
        /// <returns>
        /// The path to the update folder.
        /// </returns>
        internal static string GetUpdateFolderPath()
        {
            return Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "update");
        }

        /// <summary>
        /// It gets the path to the Fonts folder in the common app data folder
        /// </summary>
        /// <returns>
        /// The path to the directory where the system fonts are stored.
        /// </returns>
        internal static string GetSystemFontsPath()
        {
            return Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "Fonts");
        }

        /// <summary>
        /// It returns the path to the free fonts folder
        /// </summary>
        /// <returns>
        /// The path to the directory where the fonts are stored.
        /// </returns>
        internal static string GetFreeFontsPath()
        {
            return Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "Fonts", "ff");
        }
    }
}
