using Communicator.Interface;
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Text;
using Communicator.Helper;
using Microsoft.Deployment.Compression.Cab;
using Serilog;

namespace Communicator.Models
{
    /// <summary>
    /// It checks if the request contains an update file, if it does, it downloads the file, extracts it,
    /// and starts the installation
    /// </summary>
    public class Updater : IUpdater
    {

        /**
         * tmp download update file path
         */
        private string tmpDownLoadFile = string.Empty;
        /**
         * tmp exracted update file path
         */
        private string tmpExtractedFile = string.Empty;
        /**
         * the type of update content
         */
        private string contentType = string.Empty;
        /**
         * The date and time of the release
         */
        private string releasedDate = string.Empty;

        /// <summary>
        /// It checks if there is an update, if there is, it downloads the update, extracts the update,
        /// and then updates the software
        /// </summary>
        public void Update()
        {
                /* Checking if there is an update available and download it */
                if (!CheckForUpdate())
                {
                    return;
                }
                if(releasedDate == string.Empty)
                {
                    Log.Error("Unexpected error, released date not set.");
                    return;
                }
                UpdateConfiguration updateConfiguration = new UpdateConfiguration();
                if(releasedDate == updateConfiguration.GetKey("RELEASED_DATE"))
                {
                    return;
                }
                string updateExtractedFile = FileHelper.GetExtractedFileName(releasedDate);
                tmpExtractedFile = updateExtractedFile;
                if (!File.Exists(updateExtractedFile))
                {
                /* Downloading the file from the server. */
                if (GetUpdate())
                {
                    /* Extracting the file from the zip file if it is a zip file else move the file to the update folder. */
                    ExtractOrMoveFile();
                    /* Writing the released date to the configuration file. */
                    updateConfiguration.AddKey("RELEASED_DATE", releasedDate);
                    Log.Information("Wirte released date: " + releasedDate);
                }
                else
                {
                    Log.Error("Download released update file has failed!");
                    return;
                }
                }

                /* Checking if the update is a newer version the update version of the current application. */
                string updateVersion = GetUpdateVersionNumber(updateExtractedFile);
                UpdateConfiguration versionConfiguration = new UpdateConfiguration();
                versionConfiguration.AddKey("VERSION", updateVersion);
                if (updateVersion == VersionModel.getAppVersionNumber())
                {
                    return;
                }

                /* Checking if the database file exists, and if it does, it copies the configuration file
                to the update folder. */
                string tmpConfigurationFile = FileHelper.GetTmpConfigurationFileName(releasedDate);
                if (File.Exists(FileHelper.GetDataBasePath()) && !File.Exists(tmpConfigurationFile))
                {
                    /* Writing the configuration file. */
                    FileHelper.WriteIniFile(true);
                    File.Copy(FileHelper.iniFile, tmpConfigurationFile, true);
                }

                /* Starting the update process. */
                Process p = new Process();
                p.StartInfo.FileName = tmpExtractedFile;
                bool started = false;
                try
                {
                    started = p.Start();
                }
                catch (Exception e)
                {
                    /* Logging the error. */
                    Log.Error(e, "Starting the update file run into an error!");
                }
                if (!started)
                {
                    /* Deleting the file if the process is not started, and the released date, so the update is tried again. */
                    FileHelper.DeleteFile(tmpExtractedFile);
                    FileHelper.DeleteFile(tmpConfigurationFile);
                    versionConfiguration.AddKeys(new Dictionary<string, string> { { "RELEASED_DATE", string.Empty } });
                    return;
                }
                Log.Information("Update successfull started!");
                RuntimeHelper.StopApplication();
        }

        /// <summary>
        /// Given an update file, extract the version number of the application from the update file
        /// </summary>
        /// <param name="updateFile">The file name of the downloaded update file.</param>
        /// <returns>
        /// The update version number read inside the download update file.
        /// </returns>
        private string GetUpdateVersionNumber(string updateFile)
        {
            string versionNumber = string.Empty;
            CabInfo cab = new CabInfo(updateFile);

            if (!cab.Exists)
            {
                Log.Error("Error while opening update");
                return string.Empty;
            }
            string updatePath = Path.Combine(RuntimeHelper.GetInstance().GetCommonAppPath(), "update", releasedDate);
            /* Deleting the directory if it exists. */
            if (Directory.Exists(updatePath))
            {
                Directory.Delete(updatePath, true);
            }
            cab.Unpack(updatePath);
            /* Checking if the file exists, and if it does, it gets the version
            number of the file. */
            string updateCommunicatorFile = Path.Combine(updatePath, "ETLx86", "Communicator.dll");
            if (File.Exists(updateCommunicatorFile))
            {
                FileVersionInfo versionInfo = FileVersionInfo.GetVersionInfo(updateCommunicatorFile);
                versionNumber = versionInfo.FileVersion;
            }

            /* Deleting the directory. */
            if (Directory.Exists(updatePath))
            {
                try
                {
                    Directory.Delete(updatePath, true);
                }
                catch (Exception e)
                {
                    /* Logging the error. */
                    Log.Error(e, "Error while deleting update directory!");
                }
            }
            return versionNumber;
        }

        /// <summary>
        /// If the contentType is application/zip, extract the zip file into the tmpExtractedFile,
        /// delete the zip file and set the tmpDownLoadFile to tmpExtractedFile. If the contentType is
        /// application/exe, copy the tmpDownLoadFile to the tmpExtractedFile and delete the
        /// tmpDownLoadFile. Otherwise, log an error
        /// </summary>
        private void ExtractOrMoveFile()
        {
            tmpExtractedFile = FileHelper.GetExtractedFileName(releasedDate);
            Directory.CreateDirectory(FileHelper.GetUpdateFolderPath());
            if (contentType == "application/zip")
            {
                ZipArchive za = ZipFile.Open(tmpDownLoadFile, ZipArchiveMode.Read);
                foreach (ZipArchiveEntry entry in za.Entries)
                {
                    if (entry.FullName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                    {
                        entry.ExtractToFile(tmpExtractedFile);
                    }
                }
                za.Dispose();
                FileHelper.DeleteFile(tmpDownLoadFile);
            }
            else if (contentType == "application/exe")
            {
                File.Copy(tmpDownLoadFile, tmpExtractedFile, true);
                FileHelper.DeleteFile(tmpDownLoadFile);
            }
            else
            {
                Log.Error("The content type is not supported!");
            }
        }

        /// <summary>
        /// It checks for an update from the update server and if there is an update, it sets the
        /// releasedDate variable to the date of the update
        /// </summary>
        /// <returns>
        /// true if there is an update available, false if there is no update available or there is an
        /// error.
        /// </returns>
        private bool CheckForUpdate()
        {
            string version = VersionModel.getAppVersionNumber();
            Log.Information("Check for update current version is: " + version + "!");
            /* Reading the configuration file and getting the value of the key. */
            UpdateConfiguration config = new UpdateConfiguration();
            string updateServer = config.GetKey("UPDATE_SERVER");
            string secret = SecurityHelper.DecryptString(config.GetKey("SECRET"));
            string formID = config.GetKey("FORM_ID");

            if (updateServer == string.Empty || secret == string.Empty || formID == string.Empty)
            {
                return false;
            }

            Uri? uri = null;
            try
            {
                uri = new Uri("https://" + updateServer + "/backend/getetlocalreleaseddate");
            }
            catch(Exception e)
            {
                Log.Error(e, "Update return URL format is not correct!");
                return false;
            }
            string postData = "SECRET=" + Uri.EscapeDataString(secret);
            postData += "&VERSION=" + Uri.EscapeDataString(version);
            postData += "&FORM_ID=" + Uri.EscapeDataString(formID);
            /* Converting the postData string to a byte array. */
            byte[] arr = Encoding.ASCII.GetBytes(postData);

            var req = (HttpWebRequest)WebRequest.Create(uri);
            req.Method = "POST";
            /* Setting the content type and content length of the request. */
            req.ContentType = "application/x-www-form-urlencoded";
            req.ContentLength = arr.Length;
            HttpWebResponse? res = null;
            try
            {
                using (Stream post = req.GetRequestStream())
                {
                    post.Write(arr, 0, arr.Length);
                }
                res = (HttpWebResponse)req.GetResponse();
            }
            catch(Exception e)
            {
                Log.Error(e, "Get update from update server run into an error!");
                return false;
            }
            var resStream = res.GetResponseStream();
            var resStreamReader = new StreamReader(resStream, Encoding.Default);
            var responsePayload = resStreamReader.ReadToEnd();
            if (responsePayload.Length > 50)
            {
                Log.Error("Unexpected server answer");
                resStreamReader.Close();
                resStream.Close();
                res.Close();
                return false;
            }
            if (responsePayload != "UPDATE AVAILABLE")
            {
                Log.Error("There is no update available: " + responsePayload);
                resStreamReader.Close();
                resStream.Close();
                res.Close();
                return false;
            }
            try
            {
                this.releasedDate = res.GetResponseHeader("Released-Date");
            }
            catch(Exception e)
            {
                Log.Error(e, "Cannot read the response header!");
                resStreamReader.Close();
                resStream.Close();
                res.Close();
                return false;
            }
            resStreamReader.Close();
            resStream.Close();
            res.Close();
            return true;
        }

        /// <summary>
        /// It sends a POST request to the server with the following parameters: secret, released date, and
        /// formID. The server then returns a response with the update file
        /// </summary>
        /// <returns>
        /// true if the update file was downloaded and stored, false otherwise.
        /// </returns>
        private bool GetUpdate()
        {
           
            /* Reading the configuration file and getting the values for the following keys: UPDATE_SERVER,
            SECRET, FORM_ID. */
            UpdateConfiguration config = new UpdateConfiguration();
            string updateServer = config.GetKey("UPDATE_SERVER");
            string secret = SecurityHelper.DecryptString(config.GetKey("SECRET"));
            string formID = config.GetKey("FORM_ID");

            if (updateServer == null || secret == null || formID == null)
            {
                return false;
            }

            Uri? uri = null;
            try
            {
                uri = new Uri("https://" + updateServer + "/backend/getetlocalupdate");
            }
            catch (Exception e)
            {
                Log.Error(e, "Update return URL format is not correct!");
                return false;
            }
            string postData = "SECRET=" + Uri.EscapeDataString(secret);
            postData += "&RELEASED_DATE=" + Uri.EscapeDataString(releasedDate);
            postData += "&FORM_ID=" + Uri.EscapeDataString(formID);
            byte[] arr = Encoding.ASCII.GetBytes(postData);

            var req = (HttpWebRequest)WebRequest.Create(uri);
            req.Method = "POST";
            /* Setting the content type and content length of the request. */
            req.ContentType = "application/x-www-form-urlencoded";
            req.ContentLength = arr.Length;
            HttpWebResponse? res = null;
            try
            {
                using (Stream post = req.GetRequestStream())
                {
                    post.Write(arr, 0, arr.Length);
                }
                res = (HttpWebResponse)req.GetResponse();
            }
            catch (Exception e)
            {
                Log.Error(e, "Get update from update server run into an error!");
                return false;
            }
            var resStream = res.GetResponseStream();
            var resStreamReader = new StreamReader(resStream, Encoding.Default);
            contentType = res.ContentType;
            var responsePayloadUpdateFile = resStreamReader.ReadToEnd();
            resStreamReader.Close();
            resStream.Close();
            res.Close();

            if (contentType == "application/exe" || contentType == "application/zip")
            {
                try
                {
                    byte[] data = Convert.FromBase64String(responsePayloadUpdateFile);
                    tmpDownLoadFile = Path.GetTempFileName();
                    File.WriteAllBytes(tmpDownLoadFile, data);
                }
                catch (Exception)
                {
                    Log.Error("Convertation of base64 downloaded update file failed");
                    return false;
                }
                return true;
            }
            return false;
        }
    }
}
