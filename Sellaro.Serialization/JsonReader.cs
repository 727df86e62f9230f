using System.Globalization;
using System.IO;
using System.Text;

namespace Sellaro.Serialization
{
	/// <summary>
	/// Reads JSON text a token at a time. ReadToNextToken returns the text before the next
	/// structural character ( { } [ ] : , or a quote ) and consumes that character, which
	/// NextToken then holds (-1 at the end of the input).
	/// </summary>
	internal class JsonReader
	{
		readonly TextReader _reader;

		public JsonReader( TextReader reader )
		{
			_reader          = reader;
			IgnoreWhiteSpace = true;
		}

		/// <summary>
		/// When false, whitespace outside strings is returned with the text, so it can be copied.
		/// </summary>
		public bool IgnoreWhiteSpace { get; set; }

		public int NextToken { get; private set; }

		public string ReadToNextToken()
		{
			var text = new StringBuilder();
			int c;
			while ( ( c = _reader.Read() ) != -1 && "{}[]:,\"".IndexOf( (char) c ) == -1 )
			{
				if ( !IgnoreWhiteSpace || !char.IsWhiteSpace( (char) c ) )
					text.Append( (char) c );
			}
			NextToken = c;
			return text.ToString();
		}

		/// <summary>
		/// Reads a string whose opening quote has been read, up to and including its closing quote.
		/// With decode the escapes are resolved, otherwise the text is returned as written.
		/// </summary>
		public string ReadStringValue( bool decode )
		{
			var text = new StringBuilder();
			int c;
			while ( ( c = _reader.Read() ) != -1 && c != '"' )
			{
				if ( c != '\\' )
				{
					text.Append( (char) c );
					continue;
				}

				int escaped = _reader.Read();
				if ( !decode )
				{
					text.Append( '\\' ).Append( (char) escaped );
					continue;
				}

				switch ( escaped )
				{
					case 'b': text.Append( '\b' ); break;
					case 'f': text.Append( '\f' ); break;
					case 'n': text.Append( '\n' ); break;
					case 'r': text.Append( '\r' ); break;
					case 't': text.Append( '\t' ); break;
					case 'u':
						var hex = new char[4];
						_reader.ReadBlock( hex, 0, 4 );
						text.Append( (char) int.Parse( new string( hex ), NumberStyles.HexNumber ) );
						break;
					default: text.Append( (char) escaped ); break;
				}
			}
			NextToken = c;
			return text.ToString();
		}
	}
}
