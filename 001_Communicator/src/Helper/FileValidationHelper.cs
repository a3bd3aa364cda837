/*
 * Reads an uploaded form file into memory and returns its bytes only when the file passes size,
 * extension and content checks. Every rejection logs an error and returns an empty array instead
 * of throwing. The file name is HTML-encoded before it goes into any log message. The extension
 * check compares the lower-cased extension with the permitted list. For .txt and .ini files, every
 * byte must also be 7-bit ASCII; other permitted extensions pass without a content check.
 */
using System.Net;
using Communicator.Controllers;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;

namespace Communicator.Helper
{
    public class FileValidationHelper
    {
        /// <summary>
        /// An empty array stands for every failure (empty, oversized, disallowed or failed read),
        /// so callers cannot tell the reasons apart from the result.
        /// </summary>
        public static async Task<byte[]> ProcessFormFile(IFormFile formFile, ILogger<HomeController> logger, string[] permittedExtensions, long sizeLimit)
        {
            string fileName = formFile.FileName;
            string trustedFileNameForDisplay = WebUtility.HtmlEncode(fileName);

            // Check the file length. This check doesn't catch files that only have 
            // a BOM as their content.
            if (formFile.Length == 0)
            {
                logger.LogError($"Error: The file {trustedFileNameForDisplay} is empty.");
                return new byte[0];
            }

            // With sizeLimit 1024, a 1025-byte file is rejected and a file of exactly 1024 bytes
            // passes.
            if (formFile.Length > sizeLimit)
            {
                logger.LogError($"Error: The file {trustedFileNameForDisplay} exceeds {sizeLimit} bytes.");
                return new byte[0];
            }

            try
            {
                using var memoryStream = new MemoryStream();
                await formFile.CopyToAsync(memoryStream);

                // Check the content length in case the file's only
                // content was a BOM and the content is actually
                // empty after removing the BOM.
                if (memoryStream.Length == 0)
                {
                    logger.LogError($"Error: The file {trustedFileNameForDisplay} is empty.");
                }

                // When the stream is empty the validator returns false, so the empty case above
                // also ends in an empty array.
                if (!IsValidFileExtensionAndSignature(fileName, memoryStream, permittedExtensions))
                {
                    logger.LogError($"Error: The file's {trustedFileNameForDisplay} file type isn't permitted or the file's signature doesn't match the file's extension.");
                }
                else
                {
                    return memoryStream.ToArray();
                }
            }
            catch (Exception ex)
            {
                // Only the HResult is logged, not the exception message.
                logger.LogError($"Error: The file upload for {trustedFileNameForDisplay} failed. Error: {ex.HResult}");
            }
            return new byte[0];
        }

        private static bool IsValidFileExtensionAndSignature(string fileName, Stream data, string[] permittedExtensions)
        {
            if (string.IsNullOrEmpty(fileName) || data == null || data.Length == 0)
            {
                return false;
            }

            // Lower-casing makes ".INI" match ".ini"; Path.GetExtension keeps the dot, so the
            // permitted entries must be lower case and include it.
            var ext = Path.GetExtension(fileName).ToLowerInvariant();

            if (string.IsNullOrEmpty(ext) || !permittedExtensions.Contains(ext))
            {
                return false;
            }

            // CopyToAsync left the position at the end, so the stream must be rewound before its
            // bytes are read.
            data.Position = 0;

            // Disposing the BinaryReader also disposes the wrapped stream; the caller's ToArray
            // still works on a disposed MemoryStream.
            using var reader = new BinaryReader(data);
            if (ext.Equals(".txt") || ext.Equals(".ini"))
            {
                // ini validation
                for(int i=0; i < data.Length; i+=1)
                {
                    // Any byte above 127 fails the check, so non-ASCII UTF-8 text, and even a
                    // UTF-8 BOM, gets the file rejected.
                    if (reader.ReadByte() > sbyte.MaxValue)
                    {
                        return false;
                    }
                }
                return true;
            }
            // Permitted extensions other than .txt and .ini are accepted without looking at their
            // content.
            return true;
        }
    }
}
