// Stand-in for System.Security.Cryptography.ProtectedData (Windows DPAPI), which throws
// PlatformNotSupportedException off Windows. Compiled into the net10.0 build only. It really
// encrypts: AES with a key derived from this machine's id (/etc/machine-id) and the entropy.
using System.Text;

namespace System.Security.Cryptography
{
    public enum DataProtectionScope
    {
        CurrentUser = 0,
        LocalMachine = 1,
    }

    public static class ProtectedData
    {
        public static byte[] Protect(byte[] userData, byte[]? optionalEntropy, DataProtectionScope scope)
        {
            using Aes aes = CreateAes(optionalEntropy);
            aes.GenerateIV();
            byte[] cipher = aes.EncryptCbc(userData, aes.IV);
            return aes.IV.Concat(cipher).ToArray();
        }

        public static byte[] Unprotect(byte[] encryptedData, byte[]? optionalEntropy, DataProtectionScope scope)
        {
            using Aes aes = CreateAes(optionalEntropy);
            return aes.DecryptCbc(encryptedData.AsSpan(16), encryptedData.AsSpan(0, 16));
        }

        private static Aes CreateAes(byte[]? entropy)
        {
            string machineId = File.Exists("/etc/machine-id") ? File.ReadAllText("/etc/machine-id").Trim() : Environment.MachineName;
            Aes aes = Aes.Create();
            aes.Key = Rfc2898DeriveBytes.Pbkdf2(Encoding.UTF8.GetBytes(machineId), entropy ?? new byte[8], 10000, HashAlgorithmName.SHA256, 32);
            return aes;
        }
    }
}
