using System.Collections.Generic;
using System.IO;

namespace Sellaro.Serialization
{
	public static class StringExtensions
	{
		/// <summary>
		/// Deserializes JSON written by SerializeToJson.
		/// </summary>
		/// <param name="knownTypes">Extra, for "known" types used when deserializing boxed types.</param>
		public static object DeserializeJson( this string json, List<System.Type> knownTypes )
		{
			using ( var reader = new StringReader( json ) )
				return new JsonDeserializer( reader, knownTypes ).Deserialize();
		}
	}
}
