/*
 * Describes one queued request with its dates, action, state, raw request text and HTML output,
 * and names the known actions and states as string constants. Requests compare by value over all
 * their fields. getRequestProperty reads single values out of the raw request text, which holds
 * one property per CRLF-terminated line. GetModulNameForAction maps an action to the executable
 * that handles it.
 */
using System;
using System.Linq;

namespace Communicator.Models
{
    public class RequestModel
    {
        public const string ACTION_STATE_NEW = "n";
        public const string ACTION_STATE_OPEN = "o";
        public const string ACTION_STATE_WORK = "w";

        /// <summary>
        /// These are the action names; only five of them have an executable in
        /// GetModulNameForAction.
        /// </summary>
        public const string REQUEST_MOD_LIST_USB = "listusb";
        public const string REQUEST_MOD_LIST_WPRINTER = "listwprinter";
        public const string REQUEST_MOD_SMARTCARD = "listsmartcard";
        public const string REQUEST_MOD_PRINTER = "print";
        public const string REQUEST_MOD_CASH = "cash";
        public const string REQUEST_MOD_TERMINAL = "terminal";
        public const string REQUEST_MOD_CRM = "kobcrm";
        public const string REQUEST_MOD_REGISTER = "register";
        public const string REQUEST_MOD_LOGIN = "login";
        public const string REQUEST_MOD_MESSAGE = "message";
        public const string REQUEST_MOD_RESCUE = "rescue";
        public const string REQUEST_MOD_PROGRESS = "progress";
        public const string REQUEST_MOD_CONFIG = "config";

        public int tid = 0;
        public string dateRequest = string.Empty;
        public string dateStart = string.Empty;
        public string action = string.Empty;
        public string state = string.Empty;
        public string request = string.Empty;
        public string htmloutput = string.Empty;

        public RequestModel()
        {
        }

        public RequestModel(string dateRequest, string dateStart, string action, string state, string request, string htmloutput)
        {
            this.dateRequest = dateRequest;
            this.dateStart = dateStart;
            this.action = action;
            this.state = state;
            this.request = request;
            this.htmloutput = htmloutput;
        }

        /// <summary>
        /// Compares all fields, including tid; GetHashCode combines the same fields.
        /// </summary>
        public override bool Equals(Object obj)
        {
            if (obj == null || !(obj is RequestModel))
            {
                return false;
            }

            RequestModel rm = (RequestModel)obj;

            if (!this.tid.Equals(rm.tid))
            {
                return false;
            }
            if (!this.dateRequest.Equals(rm.dateRequest))
            {
                return false;
            }
            if (!this.dateStart.Equals(rm.dateStart))
            {
                return false;
            }
            if (!this.action.Equals(rm.action))
            {
                return false;
            }
            if (!this.state.Equals(rm.state))
            {
                return false;
            }
            if (!this.request.Equals(rm.request))
            {
                return false;
            }
            if (!this.htmloutput.Equals(rm.htmloutput))
            {
                return false;
            }

            return true;
        }

        public override int GetHashCode()
        {
            return HashCode.Combine(tid, dateRequest, dateStart, action, state, request, htmloutput);
        }

        /// <summary>
        /// Finds the first occurrence of key anywhere in request, skips it plus one separator
        /// character, and returns the text up to the next "\r\n". For example, request
        /// "id=7\r\nmode=print\r\n" with key "mode" gives "print". It returns empty when the key is
        /// absent, when nothing follows it, or when no "\r\n" follows, so an unterminated last line
        /// yields empty. A key that occurs inside a longer name also matches there.
        /// </summary>
        public string getRequestProperty(string key)
        {
            string value = string.Empty;

            if (this.request != null && key != null)
            {
                if (this.request.Contains(key))
                {
                    int index = this.request.IndexOf(key);
                    // Ensures that at least the separator character exists, so the Substring below
                    // cannot start past the end.
                    if (index != -1 && index + key.Length < this.request.Length)
                    {
                        string tmp = this.request.Substring(index + key.Length + 1);
                        int returnIndex = tmp.IndexOf("\r\n");
                        if (returnIndex != -1)
                        {
                            return tmp.Substring(0, returnIndex);
                        }
                    }
                }
            }

            return value;
        }

        /// <summary>
        /// Uses the argument, not this request's action field; actions without a case, such as
        /// terminal or login, give an empty string.
        /// </summary>
        public string GetModulNameForAction(string action)
        {

            string returnValue = string.Empty;

            switch (action)
            {
                case REQUEST_MOD_CASH:
                    returnValue = "mod_cash.exe";
                    break;

                case REQUEST_MOD_SMARTCARD:
                    returnValue = "mod_list_smartcard.exe";
                    break;

                case REQUEST_MOD_PRINTER:
                    returnValue = "mod_printer_ex.exe";
                    break;

                case REQUEST_MOD_LIST_USB:
                    returnValue = "mod_list_usb.exe";
                    break;

                case REQUEST_MOD_LIST_WPRINTER:
                    returnValue = "mod_list_windowprinter.exe";
                    break;
            }

            return returnValue;
        }
    }
}
