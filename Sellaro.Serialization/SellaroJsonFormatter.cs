/*
 * Turns an object graph into JSON text that JsonDeserializer can rebuild. Serialize wraps the
 * caller's stream in a writer that leaves it open, and starts a fresh id generator, so ids and
 * back-references hold only within one call. WriteValue chooses a bare literal, a JSON array or a
 * typed object node for each value, and WriteObject recurses into it for fields, ISerializable
 * entries and boxed values. The layout helpers share _depth and Settings to place whitespace.
 */
using System;
using System.Globalization;
using System.IO;
using System.Runtime.Serialization;
using System.Text;

namespace Sellaro.Serialization
{
	/// <summary>
	/// Writes an object graph as JSON the way a formatter does: each object's serializable fields,
	/// or what ISerializable.GetObjectData gives, under a "$t" entry with the object's id and type
	/// name (see JsonDeserializer). Settings.GetTypeMapping names types whose name has changed.
	/// </summary>
	public class SellaroJsonFormatter
	{
		readonly Encoding   _encoding;
		/// <summary>
		/// Reset by each Serialize call; it hands out the "$i" ids and tells which objects were
		/// already written.
		/// </summary>
		ObjectIDGenerator   _ids;
		TextWriter          _writer;
		int                 _depth;
		readonly StreamingContext _context = new StreamingContext( StreamingContextStates.All );

		public SellaroJsonFormatter()
			: this( new UTF8Encoding( false ) )
		{
		}

		public SellaroJsonFormatter( Encoding encoding )
		{
			_encoding = encoding;
			Settings  = new JsonFormatterSettings();
		}

		public JsonFormatterSettings Settings { get; set; }

		public void Serialize( Stream stream, object graph )
		{
			using ( _writer = new StreamWriter( stream, _encoding, 1024, true ) )
			{
				_ids   = new ObjectIDGenerator();
				_depth = 0;
				WriteValue( graph, typeof( object ) );
			}
		}

		void WriteValue( object value, Type declaredType )
		{
			if ( null == value )
			{
				_writer.Write( "null" );
				return;
			}

			var type     = value.GetType();
			// Strings and bools read back the same whatever the declared type, but other literals
			// and arrays are written bare only when the declared type matches; an int stored in an
			// object field gets a typed node with "$v": 5, since a bare 5 would be read back as a
			// long.
			var declared = type == declaredType || type == Nullable.GetUnderlyingType( declaredType );

			if ( value is string || value is bool || ( declared && IsLiteral( type ) ) )
				WriteLiteral( value );
			else if ( declared && type.IsArray )
				WriteArray( (Array) value );
			else
				WriteObject( value, type );
		}

		void WriteObject( object value, Type type )
		{
			bool firstTime;
			var  id = _ids.GetId( value, out firstTime );

			// Only a reference type seen before becomes a "$r" back-reference; a boxed value type
			// is written again in full.
			if ( !firstTime && Settings.PreserveReferences && !type.IsValueType )
			{
				BeginObject( "{" );
				WriteName( "$t" );
				BeginObject( "{" );
				WriteName( "$r" );
				_writer.Write( id );
				EndObject( "}" );
				EndObject( "}" );
				return;
			}

			// Literals and arrays get no helper, so further down they are wrapped under "$v" and
			// passed to WriteValue with their own type as the declared type, which makes that call
			// take the bare branch.
			var helper = IsLiteral( type ) || type.IsArray ? null : ObjectSerializationHelper.For( type );
			SerializationInfo info = null;

			if ( null != helper )
			{
				helper.RaiseSerializingEvent( value, _context );
				if ( value is ISerializable )
				{
					info = new SerializationInfo( type, new FormatterConverter() );
					( (ISerializable) value ).GetObjectData( info, _context );
					// GetObjectData may switch the type to be recreated, and the "$type" name
					// written below follows that choice.
					type = info.ObjectType;
				}
			}

			BeginObject( "{" );
			WriteName( "$t" );
			BeginObject( "{" );
			WriteName( "$i" );
			_writer.Write( id );
			WriteComma();
			WriteName( "$type" );
			WriteString( Settings.GetTypeMapping( type ) ?? type.AssemblyQualifiedName );
			EndObject( "}" );

			if ( null == helper )
			{
				WriteComma();
				WriteName( "$v" );
				WriteValue( value, type );
			}
			else if ( null != info )
			{
				foreach ( var entry in info )
				{
					WriteComma();
					WriteName( entry.Name );
					// Entries are declared as object, so each value other than a string or bool
					// carries its own "$t" type node.
					WriteValue( entry.Value, typeof( object ) );
				}
			}
			else
			{
				foreach ( var member in helper.SerializableMembers )
				{
					WriteComma();
					WriteName( member.Key );
					WriteValue( member.Value.GetValue( value ), member.Value.FieldType );
				}
			}
			EndObject( "}" );

			if ( null != helper )
				helper.RaiseSerializedEvent( value, _context );
		}

		void WriteArray( Array array )
		{
			var elementType = array.GetType().GetElementType();
			var first       = true;

			BeginObject( "[" );
			foreach ( var element in array )
			{
				if ( !first )
					WriteComma();
				first = false;
				WriteValue( element, elementType );
			}
			EndObject( "]" );
		}

		void WriteLiteral( object value )
		{
			// Enums go out as their underlying number, DateTime as a round-trip "o" string, and
			// double or float with "R" so they parse back to the same value; a char becomes a
			// one-character string.
			if ( value is string || value is char )
				WriteString( value.ToString() );
			else if ( value is bool )
				_writer.Write( (bool) value ? "true" : "false" );
			else if ( value is DateTime )
				WriteString( ( (DateTime) value ).ToString( "o", CultureInfo.InvariantCulture ) );
			else if ( value is Enum )
				WriteLiteral( Convert.ChangeType( value, Enum.GetUnderlyingType( value.GetType() ) ) );
			else
				_writer.Write( ( (IFormattable) value ).ToString( value is double || value is float ? "R" : null, CultureInfo.InvariantCulture ) );
		}

		static bool IsLiteral( Type type )
		{
			return ( type.IsPrimitive && type != typeof( IntPtr ) && type != typeof( UIntPtr ) )
			       || type.IsEnum || type == typeof( decimal ) || type == typeof( DateTime ) || type == typeof( string );
		}

		void WriteString( string value )
		{
			_writer.Write( '"' );
			JsonStringEncoder.Encode( value, _writer );
			_writer.Write( '"' );
		}

		void WriteName( string name )
		{
			WriteString( name );
			_writer.Write( Settings.NoWhiteSpace && !Settings.Pretty ? ":" : ": " );
		}

		void WriteComma()
		{
			_writer.Write( ',' );
			if ( Settings.Pretty )
				WriteNewLine();
			else if ( !Settings.NoWhiteSpace )
				_writer.Write( ' ' );
		}

		void BeginObject( string bracket )
		{
			_writer.Write( bracket );
			_depth++;
			if ( Settings.Pretty )
				WriteNewLine();
		}

		void EndObject( string bracket )
		{
			_depth--;
			if ( Settings.Pretty )
				WriteNewLine();
			_writer.Write( bracket );
		}

		void WriteNewLine()
		{
			// Four spaces per level; EndObject lowers _depth first, so a closing bracket lines up
			// with the line that opened it.
			_writer.Write( Environment.NewLine + new string( ' ', 4 * _depth ) );
		}
	}
}
