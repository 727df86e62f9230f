using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;

namespace Sellaro.Serialization
{
	/// <summary>
	/// Reads what SellaroJsonFormatter writes. An object node starts with
	/// "$t":{"$i":id,"$type":"name"} and then holds its serializable members, or "$v" with the value
	/// of a boxed primitive or array; "$t":{"$r":id} stands for an object read before.
	/// </summary>
	internal class JsonDeserializer
	{
		readonly Dictionary<int, object> _objectCache = new Dictionary<int, object>();
		readonly List<IDeserializationCallback> _callbacks = new List<IDeserializationCallback>();
		readonly List<Type>              _knownTypes;
		readonly JsonReader              _reader;

		public JsonDeserializer( TextReader reader, List<Type> knownTypes )
		{
			_reader     = new JsonReader( reader );
			_knownTypes = knownTypes ?? new List<Type>();
			Context     = new StreamingContext( StreamingContextStates.All );
		}

		public StreamingContext Context { get; private set; }

		public void CacheObject( object obj, int id )
		{
			_objectCache[ id ] = obj;
		}

		/// <summary>
		/// Reads the graph, then lets its objects that ask for it (e.g. dictionaries) complete
		/// themselves, as the binary formatter does.
		/// </summary>
		public object Deserialize()
		{
			var graph = ReadValue( typeof( object ), _reader.ReadToNextToken() );
			_callbacks.ForEach( c => c.OnDeserialization( null ) );
			return graph;
		}

		/// <summary>
		/// Reads the value that starts with text (the text before the last token read) and the
		/// token after it.
		/// </summary>
		object ReadValue( Type type, string text )
		{
			if ( text.Length > 0 )
				return ConvertLiteral( text, type );

			switch ( _reader.NextToken )
			{
				case '"':
					var value = _reader.ReadStringValue( true );
					_reader.ReadToNextToken();
					return ConvertString( value, type );
				case '[':
					return ReadArray( type );
				case '{':
					return ReadObject( type );
			}
			throw new SerializationException( "Bad Json" );
		}

		object ReadArray( Type type )
		{
			var elementType = type.IsArray ? type.GetElementType() : typeof( object );
			var items       = new ArrayList();

			while ( true )
			{
				var text = _reader.ReadToNextToken();
				if ( text.Length == 0 && _reader.NextToken == ']' )
					break;

				items.Add( ReadValue( elementType, text ) );
				if ( _reader.NextToken != ',' )
					break;
			}
			_reader.ReadToNextToken();

			var array = Array.CreateInstance( elementType, items.Count );
			items.CopyTo( array );
			return array;
		}

		object ReadObject( Type type )
		{
			var key = ReadKey();
			var id  = 0;

			if ( key == "$t" )
			{
				var descriptor = ReadDescriptor();
				string reference;
				if ( descriptor.TryGetValue( "$r", out reference ) )
				{
					_reader.ReadToNextToken();
					return _objectCache[ int.Parse( reference ) ];
				}

				id   = int.Parse( descriptor[ "$i" ] );
				type = ResolveType( descriptor[ "$type" ] );
				key  = _reader.NextToken == ',' ? ReadKey() : null;
			}

			if ( key == "$v" )
			{
				var value = ReadValue( type, _reader.ReadToNextToken() );
				CacheObject( value, id );
				_reader.ReadToNextToken();
				return value;
			}

			var builder = new ObjectBuilder( this, type ) { ObjectId = id };
			builder.SetObjectType( type );

			while ( key != null )
			{
				var memberType = builder.GetMemberType( key );
				builder.AddMember( key, ReadValue( memberType ?? typeof( object ), _reader.ReadToNextToken() ), memberType );
				key = _reader.NextToken == ',' ? ReadKey() : null;
			}
			_reader.ReadToNextToken();

			var obj = builder.BuildObject();
			if ( obj is IDeserializationCallback )
				_callbacks.Add( (IDeserializationCallback) obj );

			return obj;
		}

		/// <summary>
		/// Reads a member name and its colon, or returns null at the end of the object.
		/// </summary>
		string ReadKey()
		{
			_reader.ReadToNextToken();
			if ( _reader.NextToken != '"' )
				return null;

			var key = _reader.ReadStringValue( true );
			_reader.ReadToNextToken();
			return key;
		}

		Dictionary<string, string> ReadDescriptor()
		{
			var descriptor = new Dictionary<string, string>();
			_reader.ReadToNextToken();

			for ( var key = ReadKey(); key != null; key = _reader.NextToken == ',' ? ReadKey() : null )
			{
				var text = _reader.ReadToNextToken();
				if ( text.Length == 0 )
				{
					text = _reader.ReadStringValue( true );
					_reader.ReadToNextToken();
				}
				descriptor.Add( key, text );
			}
			_reader.ReadToNextToken();

			return descriptor;
		}

		/// <summary>
		/// A type that can't be loaded by its name is looked for among the known types, by full
		/// name and then by its own name, so mapped names of other assemblies and namespaces fit.
		/// </summary>
		Type ResolveType( string typeName )
		{
			var type = Type.GetType( typeName, LoadAssembly, FindType, false );
			if ( null == type )
				throw new SerializationException( "Unknown type: " + typeName );

			return type;
		}

		static Assembly LoadAssembly( AssemblyName assemblyName )
		{
			try
			{
				return Assembly.Load( assemblyName );
			}
			catch ( Exception )
			{
				return typeof( JsonDeserializer ).Assembly;
			}
		}

		Type FindType( Assembly assembly, string typeName, bool ignoreCase )
		{
			return ( assembly == null ? Type.GetType( typeName ) : assembly.GetType( typeName ) )
			       ?? _knownTypes.FirstOrDefault( t => t.FullName == typeName )
			       ?? _knownTypes.FirstOrDefault( t => !t.IsGenericType && t.Name == typeName.Substring( typeName.LastIndexOfAny( new[] { '.', '+' } ) + 1 ) );
		}

		static object ConvertLiteral( string text, Type type )
		{
			if ( text == "null" )
				return null;
			if ( text == "true" || text == "false" )
				return text == "true";

			type = Nullable.GetUnderlyingType( type ) ?? type;
			if ( type.IsEnum )
				return Enum.ToObject( type, Convert.ChangeType( text, Enum.GetUnderlyingType( type ), CultureInfo.InvariantCulture ) );
			if ( type == typeof( object ) )
				return text.IndexOfAny( new[] { '.', 'e', 'E' } ) == -1 ? (object) long.Parse( text, CultureInfo.InvariantCulture ) : double.Parse( text, CultureInfo.InvariantCulture );

			return Convert.ChangeType( text, type, CultureInfo.InvariantCulture );
		}

		static object ConvertString( string value, Type type )
		{
			type = Nullable.GetUnderlyingType( type ) ?? type;
			if ( type == typeof( char ) )
				return value[ 0 ];
			if ( type == typeof( DateTime ) )
				return DateTime.Parse( value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind );

			return value;
		}
	}
}
