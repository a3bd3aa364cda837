using System.Security.Cryptography;
using System.Text;
using Serilog;

namespace Communicator.Helper
{
    public class SecurityHelper
    {
        // Additional entropy
        private static byte[] entropy = Encoding.Unicode.GetBytes("ENTROPY_PLACEHOLDER");

        /// <summary>
        /// Null and empty input both map to an empty string, so an empty password cannot be told
        /// apart from none after a round trip.
        /// </summary>
        public static string EncryptString(string input)
        {
            if(input == null || input.Equals(string.Empty))
            {
                return string.Empty;
            }
            // Convert the input string to a byte array
            byte[] data = Encoding.Unicode.GetBytes(input);

            // Encrypt the data
            byte[] encryptedData = ProtectedData.Protect(data, entropy, DataProtectionScope.LocalMachine);

            // Convert the encrypted data to a base64 string for storage
            return Convert.ToBase64String(encryptedData);
        }

        /// <summary>
        /// Returns an empty string for empty, non-Base64 or undecryptable input, so bad stored
        /// values are reset rather than thrown.
        /// </summary>
        public static string DecryptString(string input)
        {
            if(input == null || input.Equals(string.Empty))
            {
                return string.Empty;
            }

            byte[] decryptedData;

            try
            {
                // Convert the input base64 string to a byte array
                byte[] encryptedData = Convert.FromBase64String(input);

                // Decrypt the data
                decryptedData = ProtectedData.Unprotect(encryptedData, entropy, DataProtectionScope.LocalMachine);
            }
            catch (Exception)
            {
                Log.Error("Import invalid password sting, reset the input!");
                return string.Empty;
            }

            // Convert the decrypted data to a string
            return Encoding.Unicode.GetString(decryptedData);
        }
    }
}
