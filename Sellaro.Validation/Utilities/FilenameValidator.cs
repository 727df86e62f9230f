using System;
using System.IO;
using System.Linq;
using System.Linq.Expressions;

namespace Sellaro.Validation.Utilities
{
    public static class FilenameValidator
    {
        /// <summary>
        /// The longest file name IsValid accepts.
        /// </summary>
        public const int MaxFilenameLength = 100;
        private static readonly Lazy<char[]> _invalidCharacters = new Lazy<char[]>(GetInvalidCharacters);

        /// <summary>
        /// Adds quotes, slashes and comma to the platform's invalid file name characters.
        /// </summary>
        private static char[] GetInvalidCharacters()
        {
            return Path.GetInvalidFileNameChars().Union(new[] {'\'', '\"', '/', '\\', ','}).Distinct().ToArray();
        }

        /// <summary>
        /// An empty name passes, since it holds no invalid characters and is under the length
        /// limit.
        /// </summary>
        public static bool IsValid(string filename)
        {
            SellaroAssert.ArgumentNotNull(filename, nameof(filename));
            if (filename.Length > MaxFilenameLength)
                return false;

            // Built once lazily and shared across threads.
            return filename.IndexOfAny(_invalidCharacters.Value) == -1;
        }

        /// <summary>
        /// Make sure filename is a GUID and nothing else
        /// </summary>
        /// <returns>True if filename is a valid GUID without extention</returns>
        public static bool IsGuidFilname(string filename)
        {
            // Only the part before the first dot is parsed, so "guid.tar.gz" passes; a null name
            // throws.
            var withoutExtension = filename.Contains(".")
                ? filename.Substring(0, filename.IndexOf(".", StringComparison.Ordinal))
                : filename;
            Guid result;
            return Guid.TryParse(withoutExtension, out result);
        }
    }
}
