/*
 * Base model for one configuration entry: a section, a name, a value and an editable flag, with
 * getters and setters for the ISectionModel interface. Names listed in ISectionModel.SECURE_FIELDS
 * mark secret values. The model keeps those values decrypted in memory and offers helpers that
 * decrypt on the way in and encrypt on the way out.
 */
using System;
using System.Linq;
using Communicator.Helper;

namespace Communicator.Models
{
    public class SectionModel: ISectionModel
    {
        public const string SECTION_LOCAL = "local";
        public const string SECTION_COMMUNICATOR = "communicator";
        public string section = string.Empty;
        public string name = string.Empty;
        public string value = string.Empty;
        /// <summary>
        /// Defaults to 1, and the three-argument constructor leaves it at that value.
        /// </summary>
        public int editable = 1;
        public static string CurrentSection = string.Empty;

        public SectionModel() { }

        public SectionModel(string section, string name, string value, int editable)
        {
            this.section = section;
            this.name = name;
            this.value = value;
            this.editable = editable;
        }

        public SectionModel(string section, string name, string value)
        {
            this.section = section;
            this.name = name;
            this.value = value;
        }

        /// <summary>
        /// Compares section, name and value only, so two entries that differ only in editable are
        /// equal; GetHashCode uses the same three fields.
        /// </summary>
        public override bool Equals(Object obj)
        {
            if (obj == null)
            {
                return false;
            }

            SectionModel s = (SectionModel)obj;

            if (!this.section.Equals(s.section))
            {
                return false;
            }
            if (!this.name.Equals(s.name))
            {
                return false;
            }
            if (!this.value.Equals(s.value))
            {
                return false;
            }
            return true;
        }

        public override int GetHashCode()
        {
            return HashCode.Combine(section, name, value);
        }

        public void SetEditable(int editable)
        {
            this.editable = editable;
        }

        public int GetEditable()
        {
            return this.editable;
        }

        public string GetSection()
        {
            return this.section;
        }

        public string GetName()
        {
            return this.name;
        }

        public string GetValue()
        {
            return this.value;
        }

        public void SetSection(string section)
        {
            this.section = section;
        }

        public void SetName(string name)
        {
            this.name = name;
        }

        public void SetValue(string value)
        {
            this.value = value;
        }

        /// <summary>
        /// Whether to decrypt depends on the name argument, not on this.name, and this.name is not
        /// changed.
        /// </summary>
        public void SetValueDecrypted(string name, string value)
        {
            if (ISectionModel.SECURE_FIELDS.Contains(name))
            {
                this.value = SecurityHelper.DecryptString(value);
            }
            else
            {
                this.value = value;
            }
        }

        /// <summary>
        /// Returns the stored value encrypted when this entry's name is secure, and otherwise the
        /// value as is; the stored value itself is not changed.
        /// </summary>
        public string GetValueEncrypted()
        {
            if (ISectionModel.SECURE_FIELDS.Contains(name))
            {
                return SecurityHelper.EncryptString(value);
            }
            else
            {
                return value;
            }
        }

        public bool IsSecure()
        {
            return ISectionModel.SECURE_FIELDS.Contains(name);
        }
    }
}
