/*
 * Starts the separate UpdateServer program on a free loopback port, waits until it listens, and
 * stops it again on Dispose. The certificate the server presents is issued once per test process
 * by a CA made here. That CA is appended to the system CA bundle, and SSL_CERT_FILE is pointed at
 * the result so that HTTPS calls from this process accept the server. Tests put release zips and
 * font files into the releases and fonts folders, which the server reads from.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Communicator.Tests
{
    /// <summary>
    /// Runs the update-server stand-in over HTTPS on this machine, with a certificate of a test CA
    /// that this process trusts.
    /// </summary>
    public sealed class UpdateServerProcess : IDisposable
    {
        private static readonly string certFolder = CreateCertificates();
        private readonly Process process;
        /// <summary>
        /// host:port without a scheme, the form tests store under UPDATE_SERVER.
        /// </summary>
        public readonly string server;
        public readonly string releases = Directory.CreateTempSubdirectory("releases").FullName;
        public readonly string fonts = Directory.CreateTempSubdirectory("fonts").FullName;

        public UpdateServerProcess(string formId, string secret)
        {
            // Port 0 lets the system choose a free port, which is released again for the server to
            // take.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            server = "localhost:" + port;

            var info = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true };
            foreach (var arg in new[] { Path.Combine(AppContext.BaseDirectory, "UpdateServer.dll"), "--port", port.ToString(),
                "--cert", Path.Combine(certFolder, "cert.pem"), "--key", Path.Combine(certFolder, "key.pem"),
                "--releases", releases, "--fonts", fonts, "--formId", formId, "--secret", secret })
            {
                info.ArgumentList.Add(arg);
            }
            process = Process.Start(info)!;
            // Blocks until the server's output reports that it has started, so requests made right
            // after construction find it listening.
            while (!process.StandardOutput.ReadLine()!.Contains("Application started")) { }
        }

        public void Dispose()
        {
            // WaitForExit after Kill makes sure the process has ended before the next test starts
            // its own server.
            process.Kill();
            process.WaitForExit();
        }

        /// <summary>
        /// setenv changes the native process environment, which Environment.SetEnvironmentVariable
        /// does not do on Unix.
        /// </summary>
        [DllImport("libc")]
        private static extern int setenv(string name, string value, int overwrite);

        private static string CreateCertificates()
        {
            string folder = Directory.CreateTempSubdirectory("certs").FullName;
            using var caKey = RSA.Create(2048);
            var caRequest = new CertificateRequest("CN=Communicator Test CA", caKey, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            // Marks the certificate as a CA in a critical extension with no path length limit, so
            // it can sign the localhost certificate.
            caRequest.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
            using var ca = caRequest.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(30));

            using var key = RSA.Create(2048);
            var request = new CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            var names = new SubjectAlternativeNameBuilder();
            names.AddDnsName("localhost");
            names.AddIpAddress(IPAddress.Loopback);
            request.CertificateExtensions.Add(names.Build());
            // The leaf ends a day before the CA (29 against 30 days), since .NET refuses to issue
            // a certificate that outlives its issuer; both are valid from yesterday on.
            using var cert = request.Create(ca, DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(29), new byte[] { 1, 2, 3, 4 });

            File.WriteAllText(Path.Combine(folder, "cert.pem"), cert.ExportCertificatePem());
            File.WriteAllText(Path.Combine(folder, "key.pem"), key.ExportPkcs8PrivateKeyPem());
            string bundle = Path.Combine(folder, "bundle.pem");
            // The bundle keeps the system's trusted CAs and adds the test CA, so this process's
            // other TLS connections still verify.
            File.WriteAllText(bundle, File.ReadAllText("/etc/ssl/certs/ca-certificates.crt") + ca.ExportCertificatePem() + "\n");
            // OpenSSL reads the variable natively, before this process's first TLS connection
            setenv("SSL_CERT_FILE", bundle, 1);
            return folder;
        }
    }
}
