/*
 * Downloads missing font files from a server into local font folders. Update receives the font
 * list, the server and a WES value, and keeps the server and WES in fields for LoadCurrentFont.
 * For each font it picks the system or the free fonts folder from the first letter of the font's
 * key. A font is requested only when its target file does not yet exist and its file name stays
 * inside the chosen folder. LoadCurrentFont posts a form request, expects a base64 body with the
 * content type "application/ttf", and writes the decoded bytes through a temporary file.
 */
using Communicator;
using Communicator.Helper;
using Communicator.Interface;
using Communicator.Models;
using Serilog;
using System;
using System.IO;
using System.Net;
using System.Text;

namespace Communicator.Models
{
    public class UpdateFonts: IUpdater
    {
        private string wes = string.Empty;
        private string server = string.Empty;
        private FontModel fontModel = new FontModel();

        public UpdateFonts()
        {
        }

        /// <summary>
        /// If LoadCurrentFont is called directly before Update, server and wes are still empty.
        /// </summary>
        public void Update(string wes, FontModel fontModel, string server)
        {
            this.wes = wes;
            this.fontModel = fontModel;
            this.server = server;

            foreach (var fontType in fontModel.fonts)
            {
                string key = fontType.Key;
                string fileName = fontModel.GetFileName(key);
                string tid = fontModel.GetTid(key);
                string fontsPath;
                string fontsFolder;
                // make directory / file name string
                if (key[0] == 's')
                {
                    // Keys starting with 's' go to the system fonts folder and keys starting with
                    // 'f' to the free fonts folder; any other key is skipped.
                    fontsFolder = FileHelper.GetSystemFontsPath();
                }
                else if (key[0] == 'f')
                {
                    fontsFolder = FileHelper.GetFreeFontsPath();
                }
                else
                {
                    continue;
                }
                fontsPath = Path.Combine(fontsFolder, fileName);

                // Rejects file names that resolve outside the folder, such as "..\x.ttf", or a
                // rooted path, which Path.Combine would return unchanged.
                if (!IsInsideFolder(fontsFolder, fontsPath))
                {
                    Log.Error("Invalid font file name: " + fileName);
                    continue;
                }

                // Existing files are never downloaded again, so an outdated font stays until it is
                // removed.
                if (!File.Exists(fontsPath))
                {
                    LoadCurrentFont(fileName, tid, fontsPath);
                }
            }
        }

        /// <summary>
        /// Both paths are made absolute and the folder gets a trailing separator, so "C:\Fonts"
        /// does not accept "C:\Fonts2\a.ttf". The comparison ignores case, and an empty folder
        /// means the current directory.
        /// </summary>
        private static bool IsInsideFolder(string folder, string path)
        {
            string folderFull = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
            if (!folderFull.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                folderFull += Path.DirectorySeparatorChar;
            }
            string pathFull = Path.GetFullPath(path);
            return pathFull.StartsWith(folderFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns true only when the font was written to fontsPath; every failure is logged and
        /// returns false without throwing.
        /// </summary>
        public bool LoadCurrentFont(string fileName, string tid, string fontsPath)
        {
            // make uri
            Uri uri = null;
            try
            {
                uri = new Uri("https://" + server + "/backend/getfont");
            }
            catch (Exception e)
            {
                Log.Error(e, "Update return URL format is not correct!");
                return false;
            }

            // make send data
            string postData = "WES=" + Uri.EscapeDataString(wes);
            // Like WES above, every value is URL-escaped, so the form body is plain ASCII.
            postData += "&FONT_ID=" + Uri.EscapeDataString(tid);
            postData += "&FILE_NAME=" + Uri.EscapeDataString(fileName);

            // Create a byte array of the data we want to send
            byte[] byteData = Encoding.ASCII.GetBytes(postData);

            // make Web Get Request
            HttpWebRequest http = (HttpWebRequest)WebRequest.Create(uri);
            http.Method = "POST";
            http.ContentType = "application/x-www-form-urlencoded";
            http.ContentLength = byteData.Length;

            // start request
            HttpWebResponse response = null;

            try
            {
                // Send POST data
                using (Stream postStream = http.GetRequestStream())
                {
                    postStream.Write(byteData, 0, byteData.Length);
                }
                response = (HttpWebResponse)http.GetResponse();
            }
            catch (Exception e)
            {
                Log.Error(e, "Get font '" + fileName + "' from server run into an error!");
                return false;
            }

            // check response
            // Get the stream containing content returned by the server.
            System.IO.Stream dataStream = response.GetResponseStream();

            // Open the stream using a StreamReader for easy access.
            StreamReader reader = new StreamReader(dataStream, System.Text.Encoding.Default);
            // The content type is read before the response is closed and must equal
            // "application/ttf" exactly; a value with added parameters is rejected.
            string contentType = response.ContentType;
            string responseBody = reader.ReadToEnd();

            // Cleanup the streams and the response.
            reader.Close();
            dataStream.Close();
            response.Close();

            // check content type
            if (contentType != "application/ttf")
            {
                Log.Error("Invalid content type for download font file: " + fileName);
                return false;
            }

            try
            {
                // The body is expected as base64 text; invalid base64 throws and ends in the catch
                // below.
                byte[] formatedBinary = Convert.FromBase64String(responseBody);
                string tempFile = Path.GetTempFileName();

                try
                {
                    File.WriteAllBytes(tempFile, formatedBinary);
                    // The copy overwrites any file already at fontsPath.
                    File.Copy(tempFile, fontsPath, true);
                }
                finally
                {
                    // Runs whether or not the write and copy succeed, so the temporary file is not
                    // left behind.
                    FileHelper.DeleteFile(tempFile);
                }
            }
            catch (Exception)
            {
                Log.Error("Error while download font file " + fileName + " from server.");
                return false;
            }

            return true;
        }
    }
}
