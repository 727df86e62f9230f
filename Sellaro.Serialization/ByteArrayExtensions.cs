using System.IO;
using System.IO.Compression;
using System.Collections.Generic;

namespace Sellaro.Serialization
{
    public static class ByteArrayExtensions
    {
        /// <summary>
        /// Deserializes a gz-compressed JSON file from a byte array.
        /// Only given to simplify, in case already using it elsewhere in exponent.
        /// </summary>
        /// <returns>A prvided object instance, or an object[] if multiples</returns>
        public static object DeserializeGzJson(this byte[] bytes)
        {
            using (var stream = new MemoryStream(bytes))
                return stream.DeserializeGzJson();
        }

        /// <summary>
        /// Deserializes a gz-compressed JSON file from a byte array.
        /// Only given to simplify, in case already using it elsewhere in exponent.
        /// </summary>
        /// <param name="types">Extra, for "known" types used when deserializing boxed types.</param>
        /// <returns>A prvided object instance, or an object[] if multiples</returns>
        public static object DeserializeGzJson(this byte[] bytes, List<System.Type> types)
        {
            using (var stream = new MemoryStream(bytes))
                return stream.DeserializeGzJson(types);
        }

        /// <summary>
        /// Deserializes a gz-compressed JSON file from a byte array.
        /// Only given to simplify, in case already using it elsewhere in exponent.
        /// </summary>
        /// <param name="types">Extra, for "known" types used when deserializing boxed types.</param>
        /// <returns>A prvided object instance, or an object[] if multiples</returns>
        public static T DeserializeGzJson<T>(this byte[] bytes, List<System.Type> types)
        {
            using (var stream = new MemoryStream(bytes))
                return (T)stream.DeserializeGzJson(types);
        }

        public static T DeserializeGzJson<T>(this byte[] bytes)
        {
            return (T)bytes.DeserializeGzJson();
        }

        /// <summary>
        ///     Expands a gzipped JSON byte array to a string.
        /// </summary>
        public static string InflateGzJson(this byte[] bytes)
        {
            using (var stream = new MemoryStream(bytes))

            using (var gzipStream = new GZipStream(stream, CompressionMode.Decompress))
            using (var reader = new StreamReader(gzipStream))
                return reader.ReadToEnd();
        }
    }
}
