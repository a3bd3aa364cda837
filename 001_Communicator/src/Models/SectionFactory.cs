/*
 * Maps a configuration section name to the model class for its entries and to the database class
 * that stores them. importConfiguration calls both methods for every entry and skips the entry
 * when either returns null, so a section has to appear in both switches to be imported. Names are
 * matched exactly and case-sensitively. The numbered special printer sections 0 to 9 share one
 * model class and one database class, told apart by the number or by the section name passed in.
 */
using Communicator.Database;
using System.Linq;
using System.Security.Cryptography;

namespace Communicator.Models
{
    public class SectionFactory
    {
        /// <summary>
        /// Get new SectionModel from regarding section name
        /// </summary>
        /// <param name="sectionName"></param>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="editable"></param>
        /// <returns>new SectionModel for generic section data OR null if no model implemented</returns>
        public static ISectionModel? GetSectionModel(string sectionName, string name, string value, int editable = 1)
        {
            // The section names here must agree with the section each model's constructor sets,
            // for example "printplugin" for PrinterModel.
            switch (sectionName)
            {
                // SECTION_LOCAL is "local"; other names such as "communicator" fall through to the
                // default and return null.
                case SectionModel.SECTION_LOCAL:
                    return new SettingsModel(name, value, editable);
                case "printplugin":
                    return new PrinterModel(name, value, editable);
                case "cache":
                    return new CacheModel(name, value, editable);
                case "specialprintermap":
                    return new SpecialPrinterMapModel(name, value, editable);
                case "specialprinter":
                    return new SpecialPrinterModel(name, value, editable);
                // The suffix digit becomes the number argument, and SpecialPrinterModel rebuilds
                // the section as "specialprinter" plus that digit, for example "specialprinter3".
                case "specialprinter0":
                    return new SpecialPrinterModel(name, value, 0, editable);
                case "specialprinter1":
                    return new SpecialPrinterModel(name, value, 1, editable);
                case "specialprinter2":
                    return new SpecialPrinterModel(name, value, 2, editable);
                case "specialprinter3":
                    return new SpecialPrinterModel(name, value, 3, editable);
                case "specialprinter4":
                    return new SpecialPrinterModel(name, value, 4, editable);
                case "specialprinter5":
                    return new SpecialPrinterModel(name, value, 5, editable);
                case "specialprinter6":
                    return new SpecialPrinterModel(name, value, 6, editable);
                case "specialprinter7":
                    return new SpecialPrinterModel(name, value, 7, editable);
                case "specialprinter8":
                    return new SpecialPrinterModel(name, value, 8, editable);
                case "specialprinter9":
                    return new SpecialPrinterModel(name, value, 9, editable);
                case "windows":
                    return new WindowsModel(name, value, editable);
                case "escpos":
                    return new EscposModel(name, value, editable);
                case "cashdisplay":
                    return new CashDisplayModel(name, value, editable);
                case "cashopener":
                    return new CashOpenerModel(name, value, editable);
                case "terminal":
                    return new CashModelTerminal(name, value, editable);
                case "opi":
                    return new CashModelOpi(name, value, editable);
                case "concardis":
                    return new ConcardisModel(name, value, editable);
                case "crm":
                    return new CrmModel(name, value, editable);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Returns a new database object on each call, or null for sections that have none.
        /// </summary>
        public static ISectionDB? GetDatabaseModelForSection(string sectionName)
        {
            switch (sectionName)
            {
                // This is the same constant used in GetSectionModel, which SettingsModel inherits
                // from SectionModel.
                case SettingsModel.SECTION_LOCAL:
                    return new SettingsDB();
                case "printplugin":
                    return new PrinterDB();
                case "cache":
                    return new CacheDB();
                // Plain "specialprinter" uses the parameterless constructor, while the map section
                // and the numbered sections pass their own name in a one-element array.
                case "specialprinter":
                    return new SpecialPrinterDB();
                case "specialprintermap":
                    return new SpecialPrinterDB(new string[] { "specialprintermap" });
                case "specialprinter0":
                    return new SpecialPrinterDB(new string[] { "specialprinter0" });
                case "specialprinter1":
                    return new SpecialPrinterDB(new string[] { "specialprinter1" });
                case "specialprinter2":
                    return new SpecialPrinterDB(new string[] { "specialprinter2" });
                case "specialprinter3":
                    return new SpecialPrinterDB(new string[] { "specialprinter3" });
                case "specialprinter4":
                    return new SpecialPrinterDB(new string[] { "specialprinter4" });
                case "specialprinter5":
                    return new SpecialPrinterDB(new string[] { "specialprinter5" });
                case "specialprinter6":
                    return new SpecialPrinterDB(new string[] { "specialprinter6" });
                case "specialprinter7":
                    return new SpecialPrinterDB(new string[] { "specialprinter7" });
                case "specialprinter8":
                    return new SpecialPrinterDB(new string[] { "specialprinter8" });
                case "specialprinter9":
                    return new SpecialPrinterDB(new string[] { "specialprinter9" });
                case "windows":
                    return new WindowsDB();
                case "escpos":
                    return new EscposDB();
                case "cashdisplay":
                    return new CashDisplayDB();
                case "cashopener":
                    return new CashOpenerDB();
                // terminal, opi and concardis all store through CashDB, even though their models
                // differ.
                case "terminal":
                    return new CashDB();
                case "opi":
                    return new CashDB();
                case "concardis":
                    return new CashDB();
                case "crm":
                    return new CrmDB();
                default:
                    return null;
            }
        }
    }
}
