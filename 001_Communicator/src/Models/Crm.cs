/*
 * Launches an external CRM program for one customer. StartModul reads the template path, the
 * export path and the launcher from CrmDB, then checks them and the customer id. It fills the
 * template's [CUSTOMERID] placeholder and writes the result to the export file. It then starts the
 * launcher with that file path as its only argument. Every failing step stops the run and returns
 * a status message, and success returns "launched".
 */
using Communicator.Database;
using Communicator.Interface;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics;
using System.IO;

namespace Communicator.Models
{
    public class Crm : IModul
    {
        private readonly ILogger logger;

        private String customerId;

        public string layoutPath = string.Empty;

        private string exportFile = string.Empty;

        private string startProgram = string.Empty;

        public Crm(string customerId, ILogger logger)
        {
            this.customerId = customerId;
            this.logger = logger;
        }

        /**
         * start the execute programm with the parameters
         */
        public string StartModul()
        {
            CrmDB db = new CrmDB();
            // All three settings are reloaded from CrmDB on each call, so CheckParameter must run
            // after these assignments.
            this.layoutPath = db.Get("crm_file_template").GetValue();
            this.exportFile = db.Get("crm_file_path").GetValue();
            this.startProgram = db.Get("crm_launcher").GetValue();

            logger.LogInformation("Start module Crm");

            // check parameter
            string result = CheckParameter();
            // CheckParameter returns an empty string when every check passes; otherwise it returns
            // the first failing message.
            if (result != string.Empty)
                return result;

            // load layout file
            string fileContent = LoadLayout();
            // An empty template is treated the same as a missing or unreadable one.
            if (null == fileContent || string.Empty == fileContent)
                return "invalid layout " + layoutPath;

            // Replace changes every occurrence; for example, customer id 42 turns
            // "id=[CUSTOMERID]" into "id=42".
            fileContent = fileContent.Replace("[CUSTOMERID]", customerId);

            // clear old export file
            try
            {
                // If the path has no directory part, GetDirectoryName returns an empty string and
                // the file is written to the current folder.
                string? directory = Path.GetDirectoryName(exportFile);
                if (!string.IsNullOrEmpty(directory))
                    Directory.CreateDirectory(directory);
                // clear old export file
                File.WriteAllText(exportFile, fileContent);
            }
            catch (Exception)
            {
                // Any failure while creating the folder or writing the file ends here, and nothing
                // is logged.
                return "error while writing the export file";
            }

            // start the programm with the parameter
            bool started;
            try
            {
                using Process program = new Process();
                program.StartInfo.FileName = this.startProgram;
                // ArgumentList passes the path as one argument, so spaces in it need no manual
                // quoting.
                program.StartInfo.ArgumentList.Add(exportFile);
                // Start returns false when no new process was started. Disposing the Process
                // object afterwards does not end the launched program.
                started = program.Start();
            }
            catch (Exception e)
            {
                logger.LogError(e, "Failed to start {modPath}", this.startProgram);
                started = false;
            }

            if (started)
            {
                return "launched";
            }
            return "error excecute while execute the ";
        }

        /**
         * check the parameter of this module
         */
        private string CheckParameter()
        {
            // The checks run in this order, so only the first missing value is reported.
            if (null == this.customerId || string.Empty == this.customerId)
                return "invalid customer id";

            if (null == this.exportFile || string.Empty == this.exportFile)
                return "crm_file_path is invalid";

            if (null == this.layoutPath || string.Empty == this.layoutPath)
                return "crm_file_template is invalid";

            if (null == this.startProgram || string.Empty == this.startProgram)
                return "crm_launcher is invalid";

            return string.Empty;
        }

        /**
         * read the layout file
         */
        private string? LoadLayout()
        {
            if (null == this.layoutPath || string.Empty == this.layoutPath)
                return null;

            FileInfo layoutFileInfo = null;
            try
            {
                // The FileInfo constructor does not touch the disk; it throws only for a malformed
                // path, and the file's existence is checked next.
                layoutFileInfo = new FileInfo(this.layoutPath);
            }
            catch (Exception e)
            {
                logger.LogCritical(e, "Can not load crm template");
                return null;
            }

            // template must exists
            if (!layoutFileInfo.Exists)
            {
                logger.LogError("Missing the crm template {layoutPath}", this.layoutPath);
                return null;
            }

            // Exceptions raised while reading the file are not caught in this method.
            return File.ReadAllText(layoutFileInfo.FullName);
        }
    }
}
