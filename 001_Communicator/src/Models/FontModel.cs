/*
 * Maps font slot keys to stored strings made of a file name, a '|' and a tid, and splits them
 * apart again when read. InitFontModel seeds the four sf slots and the ten ff slots with empty
 * values. GetFileName and GetTid return the part before or after the '|', or an empty string for a
 * null or unknown key.
 */
using System.Collections.Generic;

namespace Communicator.Models
{
    public class FontModel
    {
        public Dictionary<string, string> fonts;

        public string[] validFontKeys = new string[] { "sf0", "sf1", "sf2", "sf3", "ff0", "ff1", "ff2", "ff3", "ff4", "ff5", "ff6", "ff7", "ff8", "ff9" };

        public FontModel()
        {
            this.fonts = new Dictionary<string, string>();
        }

        /**
         * create an empty font model with all known names
         */
        public static FontModel InitFontModel()
        {
            FontModel fontModel = new FontModel();
            // add valid keywords to model
            fontModel.Add("sf0", "");
            fontModel.Add("sf1", "");
            fontModel.Add("sf2", "");
            fontModel.Add("sf3", "");

            fontModel.Add("ff0", "");
            fontModel.Add("ff1", "");
            fontModel.Add("ff2", "");
            fontModel.Add("ff3", "");
            fontModel.Add("ff4", "");
            fontModel.Add("ff5", "");
            fontModel.Add("ff6", "");
            fontModel.Add("ff7", "");
            fontModel.Add("ff8", "");
            fontModel.Add("ff9", "");

            return fontModel;
        }

        public void Add(string fontKey, string fileName)
        {
            // The indexer replaces an existing entry instead of throwing on a duplicate key, as
            // Dictionary.Add would.
            this.fonts[fontKey] = fileName;
        }

        public string GetFileName(string fontKey)
        {
            string result = null;
            if (null != fontKey && this.fonts.TryGetValue(fontKey, out result))
            {
                // split value of fontfile and tid
                string[] parts = result.Split('|');
                // A value without a '|' is returned whole as the file name.
                result = parts[0];
            }

            if (null == result)
                result = string.Empty;

            return result;
        }

        public string GetTid(string key)
        {
            string result = null;
            if (null != key && this.fonts.TryGetValue(key, out result))
            {
                if (result != string.Empty)
                {
                    // split value of fontfile and tid
                    string[] parts = result.Split('|');
                    // A non-empty value must contain a '|'; for "a.ttf|3", parts is ["a.ttf", "3"]
                    // and the result is "3".
                    result = parts[1];
                }
            }
            if (null == result)
                result = string.Empty;

            return result;
        }

    }
}
