/*
 * Parses INI-style text into a map from section names to key/value Hashtables, and can push the
 * parsed sections into the database. readIniFile fills the shared sections dictionary, either from
 * a file path, which reads the bytes and delegates, or from a byte array. getSection,
 * logConfiguration and importConfiguration all read that same dictionary, so they see nothing
 * until a read has run. Reading again merges into the existing sections, and later values
 * overwrite earlier ones. Values of keys listed in ISectionModel.SECURE_FIELDS are decrypted while
 * parsing, so the stored map holds plain values.
 */
using Serilog;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Communicator.Helper;
using Communicator.Database;

namespace Communicator.Models
{
    public class IniFileReader
    {
        private const char COMMENT_DELIMITER = ';';
        private const char KEY_VALUE_DELIMITER = '=';
        /// <summary>
        /// Maps each section name to its keys and values; it starts empty in the constructor and is
        /// filled by readIniFile.
        /// </summary>
        private Dictionary<string, Hashtable> sections = null;

        public IniFileReader()
        {
            this.sections = new Dictionary<string, Hashtable>();
        }

        /// <summary>
        /// Returns the Hashtable held for the section itself, not a copy, or null when that name
        /// was never read; names match case-sensitively.
        /// </summary>
        public Hashtable getSection(string sectionName)
        {
            Hashtable htSection = null;

            if (this.sections.ContainsKey(sectionName))
            {
                this.sections.TryGetValue(sectionName, out htSection);
            }

            return htSection;
        }

        /// <summary>
        /// Section headers go to the console while each key/value pair goes to the Serilog log;
        /// Hashtable order is not the file order.
        /// </summary>
        public void logConfiguration()
        {
            if (this.sections != null)
            {
                List<string> keys = new List<string>(this.sections.Keys);

                foreach (string currentSection in keys)
                {
                    Hashtable parameters = null;

                    // Look for the section
                    if (this.sections.TryGetValue(currentSection, out parameters))
                    {
                        // Logging the current section
                        Console.WriteLine("[" + currentSection + "]");

                        // Data processing
                        foreach (DictionaryEntry data in parameters)
                        {
                            Log.Information("{0} = {1}", data.Key, data.Value);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each line loses a trailing ';' comment, is trimmed, and is then taken as a section
        /// header, a key/value pair or an error. Key/value lines are stored under the most recent
        /// header, and lines before any header are logged and dropped. Errors are only logged and
        /// parsing goes on, so this overload returns true whenever it reaches the end.
        /// </summary>
        public bool readIniFile(byte[] fileContent)
        {
            StreamReader stream;

            try
            {
                MemoryStream memStream = new MemoryStream(fileContent);
                // The true argument turns on byte order mark detection, so a BOM in the content
                // overrides the UTF-8 default.
                stream = new StreamReader(memStream, Encoding.UTF8, true);
            }
            catch (Exception e)
            {
                Log.Error(e, "Ini file import error");
                stream = null;
            }

            string currentName = string.Empty;
            string currentSection = string.Empty;
            string currentValue = string.Empty;
            string currentLine = string.Empty;

            int index;
            Hashtable currentCollection = null;

            // Reading the config file
            while (stream.Peek() >= 0)
            {
                currentLine = stream.ReadLine();

                // The index > 0 test leaves a ';' in the first column in place, so the check below
                // skips the whole line. For example, "port=80 ; web" becomes "port=80 " and then
                // "port=80". A ';' inside a value also cuts the value off.
                index = currentLine.IndexOf(';');
                if (index > 0)
                {
                    currentLine = currentLine.Substring(0, index);
                }

                currentLine = currentLine.Trim();
                // Either if we have a comment, or an empty line, we ignore it
                if (currentLine != null && currentLine.Length != 0 && currentLine[0] != COMMENT_DELIMITER)
                {
                    // Processing section definition
                    if (currentLine.StartsWith("[") && currentLine.Contains("]"))
                    {
                        // Extract the name
                        index = currentLine.IndexOf(']');
                        // The name is the text between '[' and the first ']', trimmed, and
                        // anything after ']' is ignored; for example, "[ local ]" gives "local".
                        currentSection = currentLine.Substring(1, index - 1).Trim();

                        // Add the section in the hash table
                        if (!this.sections.ContainsKey(currentSection))
                        {
                            // A repeated header reuses the existing table, so its keys merge with
                            // the earlier block of the same name.
                            this.sections.Add(currentSection, new Hashtable());
                        }
                    }

                    // Processing key/value
                    else if (currentSection == string.Empty)
                    {
                        // No \[ or \] on this line
                        Log.Error("Import ini file empty section detected");
                    }
                    else if (currentLine.Contains('='))
                    {
                        // The line is split at the first '=', so any further '=' stays in the
                        // value; "a=b=c" yields name "a" and value "b=c".
                        index = currentLine.IndexOf('=');
                        currentName = currentLine.Substring(0, index).Trim();
                        currentValue = currentLine.Substring(index + 1).Trim();

                        // Value is the secure section is encrypted so we decrypt it here
                        if (ISectionModel.SECURE_FIELDS.Contains(currentName))
                        {
                            currentValue = SecurityHelper.DecryptString(currentValue);
                        }

                        // Enter the section
                        if (this.sections.TryGetValue(currentSection, out currentCollection))
                        {
                            // Update the hash table if the value already exists
                            // Or add it
                            if (currentCollection.ContainsKey(currentName))
                            {
                                // A repeated key within a section keeps the last value read.
                                currentCollection[currentName] = currentValue;
                            }
                            else
                            {
                                currentCollection.Add(currentName, currentValue);
                            }
                        }
                    }
                    else
                    {
                        // Bad file format: this line is not a comment, an empty line, a section title, a key/value pair
                        Log.Error("Import ini file logic error");
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns false only when the file does not exist; otherwise it returns the result of
        /// parsing the file's bytes.
        /// </summary>
        public bool readIniFile(string fileName)
        {
            if (!File.Exists(fileName))
            {
                Log.Error("The configuration file is missing!");
                return false;
            }

            byte[] fileContent = File.ReadAllBytes(fileName);
            return readIniFile(fileContent);

        }

        /// <summary>
        /// Entries of sections missing from ValidationHelper.ALLOWED_SECTIONS are skipped. Entries
        /// with no model or database class in SectionFactory, or that fail validation, are skipped
        /// one at a time without stopping the import.
        /// </summary>
        public void importConfiguration()
        {
            if (this.sections.Count > 0)
            {
                ISectionModel? sectionModel;
                ISectionDB? sectionDB;

                List<string> sections = new List<string>(this.sections.Keys);

                foreach (string currentSection in sections)
                {
                    // is section allowed
                    if (!ValidationHelper.ALLOWED_SECTIONS.Contains(currentSection))
                    {
                        Log.Information("Section {section} is not allowed to import", currentSection);
                        continue;
                    }

                    Hashtable values;

                    // Look for the section
                    if (this.sections.TryGetValue(currentSection, out values))
                    {
                        // Data processing
                        foreach (DictionaryEntry data in values)
                        {
                            // logging for debug
                            Log.Information("Import: {0} = {1}", data.Key, data.Value);

                            // create new valid object for insert into database
                            sectionModel = SectionFactory.GetSectionModel(currentSection, data.Key.ToString(), data.Value.ToString());
                            if (sectionModel == null)
                            {
                                Log.Information("no data model for secion: {currentSection} found ", currentSection);
                                continue;
                            }

                            // create new database model
                            sectionDB = SectionFactory.GetDatabaseModelForSection(currentSection);
                            // A fresh database object is created for every entry, not once per
                            // section.
                            if (sectionDB == null)
                            {
                                Log.Information("no db model for secion: {currentSection} found ", currentSection);
                                continue;
                            }

                            // validate object
                            ValidationHelper validationHelper = new ValidationHelper(sectionModel);
                            if (validationHelper.validate())
                            {
                                // Values reach the model already decrypted by readIniFile.
                                sectionDB.Add(sectionModel, false);
                            }
                        }
                    }

                }
            }
        }
    }
}
