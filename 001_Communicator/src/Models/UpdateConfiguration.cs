/*
 * Keeps the key/value pairs of the "update" section in a file named "udate.ini" under the common
 * application path. The constructor creates that file with only its header when it is missing,
 * then loads the section through IniFileReader. Each add then updates the in-memory Hashtable and
 * rewrites the entire file.
 */
using Serilog;
using System.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Communicator.Helper;
using System.Text;

namespace Communicator.Models
{
    public class UpdateConfiguration
    {
        private const string FILE_NAME = "udate.ini";
        private const string SECTION_NAME = "update";

        /// <summary>
        /// Holds the update section; it is never null after the constructor, because ReadFile
        /// substitutes an empty table.
        /// </summary>
        private Hashtable configuration;
        private string configFileName = string.Empty;

        public UpdateConfiguration()
        {
            this.configFileName = Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), UpdateConfiguration.FILE_NAME);
            if (!File.Exists(this.configFileName))
            {
                // Permissions are set while the new file is still open, right after the header is
                // written.
                using (FileStream fs = File.Create(this.configFileName))
                {
                    Byte[] title = new UTF8Encoding(true).GetBytes("[" + SECTION_NAME + "]");
                    fs.Write(title, 0, title.Length);

                    // grant acces
                    FileHelper.SetFilePermissions(this.configFileName);
                }
            }

            this.ReadFile();
        }

        private void ReadFile()
        {
            IniFileReader iniFileReader = new IniFileReader();
            iniFileReader.readIniFile(this.configFileName);

            // Values of secure keys arrive here already decrypted by IniFileReader.
            this.configuration = iniFileReader.getSection(SECTION_NAME);

            if (this.configuration == null)
            {
                this.configuration = new Hashtable();
            }
        }

        /// <summary>
        /// Writes the header and every key as a "key=value" line, replacing the previous file. The
        /// order follows the Hashtable, not the original file. A write failure is logged and not
        /// rethrown.
        /// </summary>
        private void WriteFile()
        {
            if (this.configFileName != null && this.configFileName != string.Empty && this.configuration != null)
            {
                // write output
                StringBuilder stringBuilder = new StringBuilder();
                stringBuilder.Append("[" + SECTION_NAME + "]");
                stringBuilder.Append(Environment.NewLine);

                foreach (DictionaryEntry confItem in this.configuration)
                {
                    stringBuilder.Append(confItem.Key);
                    stringBuilder.Append("=");
                    stringBuilder.Append(confItem.Value);
                    stringBuilder.Append(Environment.NewLine);
                }

                // save the config file
                try
                {
                    File.WriteAllText(this.configFileName, stringBuilder.ToString());
                }
                catch (Exception e)
                {
                    Log.Error(e, "Error while saving update configuration {0}");
                }
            }
        }

        /// <summary>
        /// Ignores null or empty keys and values, and rewrites the file once for each accepted key.
        /// </summary>
        public void AddKey(string key, string value)
        {
            if (key != null && key != string.Empty && value != null && value != string.Empty)
            {
                if (this.configuration.ContainsKey(key))
                {
                    this.configuration[key] = value;
                }
                else
                {
                    this.configuration.Add(key, value);
                }
                this.WriteFile();
            }
        }

        /// <summary>
        /// Unlike AddKey, this stores empty values, so a key can be set to an empty string; the
        /// file is written once after all keys are added.
        /// </summary>
        public void AddKeys(Dictionary<string, string> dict)
        {
            if (dict == null)
                return;

            foreach (KeyValuePair<string, string> item in dict)
            {
                if (this.configuration.ContainsKey(item.Key))
                {
                    this.configuration[item.Key] = item.Value;
                }
                else
                {
                    this.configuration.Add(item.Key, item.Value);
                }
            }
            // save the config file
            this.WriteFile();
        }

        /// <summary>
        /// Returns an empty string for an unknown key.
        /// </summary>
        public string GetKey(string key)
        {
            if (this.configuration != null && this.configuration.ContainsKey(key))
            {
                return this.configuration[key].ToString();
            }

            return string.Empty;
        }
    }
}
