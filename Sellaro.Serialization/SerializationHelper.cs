/*
 * Wraps BinaryFormatter to turn objects into byte arrays or files and back, applying the static
 * Binder only when deserializing.
 */
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace Sellaro.Serialization {
	public static class SerializationHelper
	{
		/// <summary>
		/// Shared by every Deserialize call; null leaves the formatter's default type binding.
		/// </summary>
		public static SerializationBinder Binder;

		public static object Deserialize( this byte[] data )
		{
			return Deserialize< object >( data );
		}

		public static T Deserialize< T >( this byte[] data )
		{
			using ( var stream = new MemoryStream( data ) )
				return Deserialize< T >( stream );
		}

		public static T Deserialize< T >( Stream stream )
		{
			// The result is cast to T, so a mismatched type throws InvalidCastException.
			return (T) new BinaryFormatter { Binder = Binder }.Deserialize( stream );
		}

		public static bool CanBeSerialized< T >( this T objectToTestSerializing )
		{
			try
			{
				Serialize( objectToTestSerializing );
				return true;
			}
			catch
			{
				return false;
			}
		}

		public static byte[] Serialize< T >( this T objectToSerialize )
		{
			if ( null == objectToSerialize )
				return null;

			byte[] bytes;
			using ( var memoryStream = new MemoryStream() ) {
				var binaryFormatter = new BinaryFormatter();
				binaryFormatter.Serialize( memoryStream, objectToSerialize );
				bytes = memoryStream.ToArray();
				memoryStream.Close();
			}
			return bytes;
		}

		public static string SerializeToFile< T >( this T objectToSerialize, string filepath, FileMode mode = FileMode.Create )
		{
			// FileMode.Create, the default, replaces any existing file.
			using ( var fileStream = File.Open( filepath, mode ) )
			{
				var binaryFormatter = new BinaryFormatter();
				binaryFormatter.Serialize( fileStream, objectToSerialize );
				fileStream.Close();
			}

			return filepath;
		}
	}
}
