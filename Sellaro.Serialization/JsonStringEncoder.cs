/*
 * Escapes backslashes and double quotes for JSON string content, and decodes a JSON string value
 * through JsonReader.
 */
using System.IO;

namespace Sellaro.Serialization {
	public static class JsonStringEncoder
	{
		public static void Encode( string value, TextWriter writer ) {
			// Backslashes must be doubled first, because escaping quotes first would double the
			// backslash it adds, turning a"b into a\\"b instead of a\"b.
			var encodedString =
				value
					.Replace( "\\", "\\\\" )
					.Replace( "\"", "\\\"" );

			writer.Write( encodedString );
		}

		public static string Encode( string value ) {
			using ( var writer = new StringWriter() )
			{
				Encode( value, writer );
				return writer.ToString();
			}
		}

		public static string Decode( string encoded ) {
			using ( var reader = new StringReader( encoded ) )
			{
				var jsonStreamReader = new JsonReader( reader );
				jsonStreamReader.ReadToNextToken();

				return jsonStreamReader.ReadStringValue( true );
			}
		}
	}
}
