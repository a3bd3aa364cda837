/*
 * Registers this workstation with an update server. RegisterUpdateServer wraps a RegisterModel
 * built from the form ID, key and return URL. Register first validates these values, which also
 * derives the server host from the URL. It then writes the server, the encrypted key, the form ID
 * and an empty release date into the update configuration file. The integer codes it returns are
 * the same ones the result helpers append to the return URL.
 */
using Communicator.Interface;
using System;
using System.Collections.Generic;
using System.Linq;
using Serilog;
using Communicator.Helper;

namespace Communicator.Models
{
    public class RegisterModel : IUpdater
    {
        public int updateID = 0;
        public string returnURL = string.Empty;
        /// <summary>
        /// The key is held in plain text here and is encrypted only when Register writes it out.
        /// </summary>
        public string updateKey = string.Empty;
        public string updateServer = string.Empty;

        public RegisterModel()
        {

        }
    }

    public class RegisterUpdateServer : IUpdater
    {
        public RegisterModel registerModel;

        /// <summary>
        /// NO_ERROR is 1 and every failure code is negative, so callers can tell them apart by
        /// sign.
        /// </summary>
        public const int NO_ERROR = 1;
        public const int ERROR_RESULT_URL_MISSING = -1;
        public const int ERROR_WRONG_PARAMETER = -2;
        public const int ERROR_CONFIGURATION = -3;

        public RegisterUpdateServer(int formID, string registerKey, string returnURL)
        {
            registerModel = new RegisterModel();
            registerModel.updateID = formID;
            registerModel.updateKey = registerKey;
            registerModel.returnURL = returnURL;
        }

        /// <summary>
        /// Returns the CheckParams code on invalid input, ERROR_CONFIGURATION when writing the
        /// configuration throws, and NO_ERROR otherwise.
        /// </summary>
        public int Register()
        {
            Log.Information("Register update check params ... ");

            int states = CheckParams();
            if (states != NO_ERROR)
            {
                return states;
            }

            Log.Information("Register update write parameter for this workstation with update id " + registerModel.updateID.ToString() + " .");

            // Only the key is encrypted; the other values are written as they are.
            string secured_key = SecurityHelper.EncryptString(registerModel.updateKey);
            Dictionary<string, string> dict = new Dictionary<string, string>();
            dict.Add("UPDATE_SERVER", registerModel.updateServer);
            dict.Add("SECRET", secured_key);
            dict.Add("FORM_ID", registerModel.updateID.ToString());
            dict.Add("RELEASED_DATE", string.Empty);

            try
            {
                // Creating UpdateConfiguration creates the file with its header if it is absent,
                // and AddKeys then rewrites the whole file once.
                UpdateConfiguration updateConfiguration = new UpdateConfiguration();
                updateConfiguration.AddKeys(dict);

            }
            catch (Exception e)
            {
                Log.Information(e, "Error while save the server registration!");
                return ERROR_CONFIGURATION;
            }

            return NO_ERROR;
        }

        /// <summary>
        /// The checks run in order and the first failure wins. An empty return URL gives -1, while
        /// a zero form ID, an empty key or a URL that is not absolute each give -2.
        /// </summary>
        private int CheckParams()
        {
            // check parameters
            if (registerModel.returnURL.Equals(string.Empty))
            {
                Log.Error("Register update result url is missing");
                return ERROR_RESULT_URL_MISSING;
            }

            if (registerModel.updateID == 0)
            {
                Log.Error("Register update update id is missing!");
                return ERROR_WRONG_PARAMETER;
            }

            if (registerModel.updateKey.Equals(string.Empty))
            {
                Log.Error("Register update update key is missing!");
                return ERROR_WRONG_PARAMETER;
            }
            // get server from URL
            if (!Uri.TryCreate(registerModel.returnURL, UriKind.Absolute, out Uri? returnValue))
            {
                Log.Error("Register update result url is not valid!");
                return ERROR_WRONG_PARAMETER;
            }
            // Register depends on this side effect: the update server is the host part of the
            // return URL, so CheckParams must run before UPDATE_SERVER is written.
            registerModel.updateServer = returnValue.Host;

            return NO_ERROR;
        }

        internal string GetSuccessResultURL()
        {
            // The result parameter is appended with '&' as is, giving for instance
            // "...&register_result=1".
            return registerModel.returnURL + "&register_result=" + NO_ERROR;
        }

        /// <summary>
        /// states is appended unchanged, so ERROR_WRONG_PARAMETER gives "&amp;register_result=-2".
        /// </summary>
        internal string GetErrorResultURL(int states)
        {
            return registerModel.returnURL + "&register_result=" + states;
        }
    }
}
