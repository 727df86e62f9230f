using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace Sellaro.Serialization
{
	public static class StreamExtensions
	{
		/// <summary>
		/// Deserializes gz-compressed JSON written by SerializeToGzJson.
		/// </summary>
		public static object DeserializeGzJson( this Stream stream )
		{
			return stream.DeserializeGzJson( null );
		}

		/// <param name="types">Extra, for "known" types used when deserializing boxed types.</param>
		public static object DeserializeGzJson( this Stream stream, List<System.Type> types )
		{
			using ( var gzipStream = new GZipStream( stream, CompressionMode.Decompress, true ) )
			using ( var reader = new StreamReader( gzipStream ) )
				return new JsonDeserializer( reader, types ).Deserialize();
		}
	}
}
