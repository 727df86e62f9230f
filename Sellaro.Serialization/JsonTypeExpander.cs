/*
 * Rewrites reference-preserving JSON text so that each repeated reference also carries its type
 * name. It copies the input token by token, whitespace included, and watches for "$t" keys. An id
 * introduced with "$i" records its type name in a map, and a later "$r" to that id gets a "$type"
 * entry with that name plus a closing brace. A reference must therefore come after its definition.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Sellaro.Serialization
{
	class JsonTypeExpander
	{
		readonly StringBuilder _builder = new StringBuilder();
		readonly JsonReader _reader;
		/// <summary>
		/// Whitespace most recently written, reused as indentation for an inserted "$type" line.
		/// </summary>
		string _lastWhitespaceWritten;

		JsonTypeExpander( JsonReader reader )
		{
			_reader      = reader;
		}

		int NextToken { get { return _reader.NextToken; } }

		public static string ExpandTypes( string json ) {
			const bool dontIgnoreWhiteSpace = false;

			using ( var reader   = new StringReader( json ) )
			{
				var expander = new JsonTypeExpander( new JsonReader(reader) { IgnoreWhiteSpace = dontIgnoreWhiteSpace } );
				return expander.ExpandTypes();
			}
		}

		string ExpandTypes()
		{
			var objectMap = new Dictionary<int, string>();

			while ( NextToken != -1 )
			{
				if ( ReadAndWriteToNextToken() != "$t" )
					continue;

				ReadAndWriteToNextToken();

				if ( NextToken != ':' )
					continue;

				ReadAndWriteToNextToken();
				ReadAndWriteToNextToken();

				string referenceName = _reader.ReadToNextToken();
				_reader.ReadToNextToken();
				// The reference kind and the id are consumed without being copied, and are
				// re-emitted as an $i entry with the same id.
				int     objectId = int.Parse( _reader.ReadToNextToken() );

				_builder.Append( "$i\":" );
				_builder.Append( objectId );
				_builder.Append( ',' );

				switch ( referenceName )
				{
					case "$i":
						ReadAndWriteToNextToken();
						ReadAndWriteToNextToken();
						ReadAndWriteToNextToken();
						ReadAndWriteToNextToken();

						string typeName = ReadAndWriteStringValue();
						string knownTypeName;

						if ( objectMap.TryGetValue( objectId, out knownTypeName ) )
						{
							// An id seen again with a different type name is rejected.
							if ( knownTypeName != typeName )
								throw new ArgumentException( "Bad Json" );

							break;
						}

						objectMap.Add( objectId, typeName );
						break;
					case "$r":
						// An id never introduced by "$i" throws KeyNotFoundException here.
						_builder.AppendLine( _lastWhitespaceWritten + "\"$type\":\"" + objectMap[objectId] + "\"" );
						_builder.Append( new string( ' ', _lastWhitespaceWritten.Length - 4 ) + "}" );
						break;
				}
			}

			return _builder.ToString();
		}

		string ReadAndWriteStringValue()
		{
			string value = _reader.ReadStringValue( false );
			Write( value );

			return value;
		}

		string ReadAndWriteToNextToken()
		{
			string str = _reader.ReadToNextToken();
			Write( str );

			return str;
		}

		/// <summary>
		/// Each piece is followed by the character at NextToken, which is the delimiter the reader
		/// stopped on.
		/// </summary>
		void Write( string str )
		{
			if ( string.IsNullOrWhiteSpace( str ) )
			{
				_lastWhitespaceWritten = str;
			}

			_builder.Append( str );

			if ( NextToken != -1 )
			{
				_builder.Append( (char) NextToken );
			}
		}
	}
}
