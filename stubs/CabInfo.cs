// Stand-in for Microsoft.Deployment.Compression.Cab.CabInfo (a Windows library that calls
// cabinet.dll). Compiled into the net10.0 build only. It hands the work on to Debian's
// cabextract, which also finds a cabinet appended to another file.
using System.Diagnostics;

namespace Microsoft.Deployment.Compression.Cab
{
    public class CabInfo
    {
        private readonly string path;

        public CabInfo(string path)
        {
            this.path = path;
        }

        /// <summary>True when the file exists and cabextract finds a cabinet in it.</summary>
        public bool Exists => File.Exists(path) && Run("-l", path) == 0;

        public void Unpack(string destDirectory)
        {
            Directory.CreateDirectory(destDirectory);
            if (Run("-q", "-d", destDirectory, path) != 0)
            {
                throw new IOException("cabextract could not unpack " + path);
            }
        }

        private static int Run(params string[] args)
        {
            var info = new ProcessStartInfo("cabextract") { RedirectStandardOutput = true, RedirectStandardError = true };
            foreach (string arg in args)
            {
                info.ArgumentList.Add(arg);
            }
            using Process process = Process.Start(info)!;
            process.StandardOutput.ReadToEnd();
            process.StandardError.ReadToEnd();
            process.WaitForExit();
            return process.ExitCode;
        }
    }
}
