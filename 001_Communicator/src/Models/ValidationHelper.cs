/*
 * Decides whether one setting change, given as an ISectionModel holding a section, name and value,
 * may be applied. validate lets a "local"/"language" change skip every list and apply at once
 * through LanguageHelper. Any other change must name a section in ALLOWED_SECTIONS, and that
 * section selects one name list. The name must appear in that list, and the value must be at most
 * 255 characters long. Rejections are mostly logged through the static Serilog Log and return
 * false.
 */
using Communicator.Interface;
using Serilog;
using System;
using System.Linq;

namespace Communicator.Models
{
    /**
     * central class for checking the given parameters for correctness
     * 
     * @param ISectionModel sectionModel
     */
    public class ValidationHelper : IValidate
    {
        /// <summary>
        /// Being listed here is required but not enough: "update" and "cash" have no case in
        /// validate, so changes to them are still rejected.
        /// </summary>
        public static readonly string[] ALLOWED_SECTIONS = new string[] { "local", "printplugin", "cache", "specialprinter", "specialprintermap", "specialprinter0", "specialprinter1", "specialprinter2", "specialprinter3", "specialprinter4", "specialprinter5", "specialprinter6", "specialprinter7", "specialprinter8", "specialprinter9", "windows", "escpos", "cashdisplay", "cashopener", "terminal", "opi", "concardis", "crm", "update", "epson", "cash" };
        /// <summary>
        /// Lookups are exact and case-sensitive, so "proxyUser" passes for "local" while
        /// "proxyuser" does not; printplugin uses the lowercase forms instead.
        /// </summary>
        public static readonly string[] ALLOWED_SETTINGS_NAME = new string[] { "charset", "debug", "logging", "proxy", "proxyUser", "proxyPassword", "servername", "language" };
        public static readonly string[] ALLOWED_PRINTPLUGIN_NAME = new string[] { "dpi", "ticket", "invoice", "receipt", "aboseldef", "printerselector", "printer0", "printer1", "printer2", "printer3", "printer4", "printer5", "printer6", "printer7", "printer8", "printer9", "printer10", "printer11", "printer12", "printer13", "printer14", "printer15", "printer16", "printer17", "printer18", "printer19", "barcodeheight", "barcodewidth", "barcodecrypt", "barcodetext", "barcodetest", "barcodeanchor", "imageanchor", "charset", "shownoprint", "DisplayLocaleMessages", "DisplayLocaleErrorMessages", "debug", "proxy", "proxyuser", "proxypwd" };
        /// <summary>
        /// Covers twenty redirect slots and twenty tray slots, numbered 0 to 19, plus offset, font
        /// and layout options.
        /// </summary>
        public static readonly string[] ALLOWED_WINDOWS_NAME = new string[] { "redirect0", "redirect1", "redirect2", "redirect3", "redirect4", "redirect5", "redirect6", "redirect7", "redirect8", "redirect9", "redirect10", "redirect11", "redirect12", "redirect13", "redirect14", "redirect15", "redirect16", "redirect17", "redirect18", "redirect19", "tray0", "tray1", "tray2", "tray3", "tray4", "tray5", "tray6", "tray7", "tray8", "tray9", "tray10", "tray11", "tray12", "tray13", "tray14", "tray15", "tray16", "tray17", "tray18", "tray19", "nodefaultwarning", "xoffticket", "yoffticket", "xoffinvoice", "yoffinvoice", "freefont00", "freefont01", "freefont02", "freefont03", "freefont04", "freefont05", "freefont06", "freefont07", "freefont08", "freefont09", "FontScale", "labelprinter", "printtime", "positioning" };
        /// <summary>
        /// This one list is shared by "specialprinter" and by "specialprinter0" through
        /// "specialprinter9".
        /// </summary>
        public static readonly string[] ALLOWED_SPECIALPRINTER_NAME = new string[] { "printertype", "dpi", "port", "memory", "xstart", "startadj", "stopadj", "cutter", "paper", "contrast", "performance", "sleep", "length", "printertest", "rfid", "sdcompanyid", "freefont00", "freefont01", "freefont02", "freefont03", "freefont04", "freefont05", "freefont06", "freefont07", "freefont08", "freefont09", "orderprefix", "ordersuffix", "useTTF", "useRTF", "useDynamicCTR" };
        public static readonly string[] ALLOWED_CACHE_NAME = new string[] { "images", "maxsize", "maxtime", "boca", "bocamemory", "bocatime", "intermec", "intermecmemory", "intermectime" };
        /// <summary>
        /// This list is never selected, because the "epson" case uses ALLOWED_ESCPOS_NAME. That list
        /// also accepts "dpi".
        /// </summary>
        public static readonly string[] ALLOWED_EPSON_NAME = new string[] { "port", "startadj", "stopadj" };
        public static readonly string[] ALLOWED_ESCPOS_NAME = new string[] { "port", "dpi", "startadj", "stopadj" };
        public static readonly string[] ALLOWED_CASHOPENER_NAME = new string[] { "type", "port" };
        public static readonly string[] ALLOWED_CASHDISPLAY_NAME = new string[] { "type", "port", "ankermode" };
        public static readonly string[] ALLOWED_TERMINAL_NAME = new string[] { "terminaltype" };
        public static readonly string[] ALLOWED_CONCARDIS_NAME = new string[] { "communicationtype", "loginafterauthorizatation", "zeroConfigbyte", "ip", "ipport", "port", "baud", "bits", "parity", "stopbits" };
        public static readonly string[] ALLOWED_OPI_NAME = new string[] { "ip", "terminalIpPort", "deviceIpPort" };
        /// <summary>
        /// Only these two CRM settings can be changed; crm_file_template, which Crm also reads, is
        /// not in the list.
        /// </summary>
        public static readonly string[] ALLOWED_CRM_NAME = new string[] { "crm_file_path", "crm_launcher" };
        /// <summary>
        /// The names in the map section are the per-printer section names themselves.
        /// </summary>
        public static readonly string[] ALLOWED_SPECIALPRINTERMAP_NAME = new string[] { "specialprinter0", "specialprinter1", "specialprinter2", "specialprinter3", "specialprinter4", "specialprinter5", "specialprinter6", "specialprinter7", "specialprinter8", "specialprinter9" };

        /// <summary>
        /// Holds the single setting under test, fixed at construction; validate only reads it, so
        /// it can be called again.
        /// </summary>
        private ISectionModel sectionModel;

        public ValidationHelper(ISectionModel sectionModel)
        {
            this.sectionModel = sectionModel;
        }

        /**
         * check if the model parameter shuld be changed
         * 
         * @param sectionModel
         * @return Boolean
         */
        public bool validate()
        {
            // the language do direktly a change of language
            if (this.sectionModel.GetSection().Equals("local") && this.sectionModel.GetName().Equals("language"))
            {
                // Returns LanguageHelper's result directly, so the change is applied during
                // validation and skips the section, name and length checks.
                return Helper.LanguageHelper.ChangeLanguage(this.sectionModel.GetValue());
            }

            // is the section allowed
            if (!ALLOWED_SECTIONS.Contains(sectionModel.GetSection()))
            {
                // Unknown sections are rejected here, before any name list is chosen.
                Log.Information("Section {section} is not allowed to change", this.sectionModel.GetSection());
                return false;
            }

            // get the correct validation field
            string[] names = null;

            // Each case maps a section to its name list; "epson" and "escpos" share one list, as
            // do the eleven specialprinter sections.
            switch (sectionModel.GetSection())
            {
                case "local":
                    names = ALLOWED_SETTINGS_NAME;
                    break;
                case "printplugin":
                    names = ALLOWED_PRINTPLUGIN_NAME;
                    break;
                case "cache":
                    names = ALLOWED_CACHE_NAME;
                    break;
                case "specialprinter":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter0":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter1":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter2":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter3":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter4":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter5":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter6":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter7":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter8":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprinter9":
                    names = ALLOWED_SPECIALPRINTER_NAME;
                    break;
                case "specialprintermap":
                    names = ALLOWED_SPECIALPRINTERMAP_NAME;
                    break;
                case "windows":
                    names = ALLOWED_WINDOWS_NAME;
                    break;
                case "epson":
                    names = ALLOWED_ESCPOS_NAME;
                    break;
                case "escpos":
                    names = ALLOWED_ESCPOS_NAME;
                    break;
                case "cashdisplay":
                    names = ALLOWED_CASHDISPLAY_NAME;
                    break;
                case "cashopener":
                    names = ALLOWED_CASHOPENER_NAME;
                    break;
                case "terminal":
                    names = ALLOWED_TERMINAL_NAME;
                    break;
                case "opi":
                    names = ALLOWED_OPI_NAME;
                    break;
                case "concardis":
                    names = ALLOWED_CONCARDIS_NAME;
                    break;
                case "crm":
                    names = ALLOWED_CRM_NAME;
                    break;
            }

            if (null == names)
            {
                // Reached for sections that are allowed but have no case, such as "update" or
                // "cash"; this rejection is not logged.
                return false;
            }

            // is the name allowed
            if (!names.Contains(this.sectionModel.GetName()))
            {
                // Names are matched with ordinal string equality: section "cache" with name
                // "maxsize" passes, but "MaxSize" fails.
                Log.Information("Name {name} is not allowed to change", this.sectionModel.GetName());
                return false;
            }

            // is the value too long
            if (sectionModel.GetValue().Length > 255)
            {
                // Reached when the value has 256 or more characters; a value of exactly 255 is
                // still accepted.
                Log.Information("Value {value} is not allowed to change", this.sectionModel.GetValue());
                return false;
            }
            // True only after the section, name and length checks have all passed.
            return true;
        }

    }
}
