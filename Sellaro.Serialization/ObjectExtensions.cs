/*
 * Serializes objects to JSON with SellaroJsonFormatter, optionally gzip-compressed, into a stream,
 * a byte array or a string.
 */
using System.IO;
using System.IO.Compression;
using System.Text;

namespace Sellaro.Serialization
{
	public static class ObjectExtensions
	{
		public static byte[] SerializeToGzJson( this object obj )
		{
			using (var stream = new MemoryStream())
			{
				SerializeToGzJson( obj, stream );

				// ToArray still works here even though disposing the GZipStream has already closed
				// this memory stream.
				return stream.ToArray();
			}
		}

		public static void SerializeToGzJson( this object obj, Stream stream )
		{
			// Disposing the GZipStream flushes the compressed data and also closes the caller's
			// stream.
			using ( var gzipStream = new GZipStream( stream, CompressionMode.Compress ) )
				SerializeToJson( obj, gzipStream );
		}

		public static void SerializeToJson( this object obj, Stream stream, JsonFormatterSettings settings = null )
		{
			var jsonFormatter = new SellaroJsonFormatter();

			// Without settings, the formatter keeps its own defaults.
			if ( null != settings ) {
				jsonFormatter.Settings = settings;
			}

			jsonFormatter.Serialize( stream, obj );
		}

		public static string SerializeToJson( this object obj, JsonFormatterSettings settings = null )
		{
			using ( var ms = new MemoryStream() )
			{
				obj.SerializeToJson( ms, settings );

				// The bytes are decoded as UTF-8.
				return Encoding.UTF8.GetString( ms.ToArray() );
			}
		}

		public static void SerializeToJson( this object obj, Stream stream, Encoding encoding )
		{
			var jsonFormatter = new SellaroJsonFormatter( encoding );
			jsonFormatter.Serialize( stream, obj );
		}
	}
}
