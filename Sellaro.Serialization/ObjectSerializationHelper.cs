/*
 * Gathers, once per type, the reflection data needed to fill and notify objects during
 * serialization, and caches it in a shared thread-safe dictionary. It maps serializable fields not
 * marked NonSerialized by a cleaned name. It also finds the OnSerializing, OnSerialized,
 * OnDeserializing and OnDeserialized callbacks along the inheritance chain and, for ISerializable
 * types, their SerializationInfo constructor. DeserializeObject then either runs that constructor
 * on an existing instance or copies matching entries into fields.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;

namespace Sellaro.Serialization {
	internal class ObjectSerializationHelper
	{
		static readonly ConcurrentDictionary< Type, ObjectSerializationHelper > ObjectConstructionHelperCache =
			new ConcurrentDictionary< Type, ObjectSerializationHelper >();
		readonly Stack< MethodInfo >            _onDeserialized;
		readonly Stack< MethodInfo >            _onDeserializing;
		readonly Stack< MethodInfo >            _onSerialized;
		readonly Stack< MethodInfo >            _onSerializing;
		readonly ConstructorInfo               _serializableConstructor;
		readonly Dictionary< string, FieldInfo > _serializableMembers;

		public ObjectSerializationHelper( Type type )
		{
			var memberInfos =
				FormatterServices.GetSerializableMembers( type );

			// ToDictionary throws ArgumentException if two fields map to the same cleaned name.
			_serializableMembers =
				memberInfos
					.OfType< FieldInfo >()
					.Where(m => !Attribute.IsDefined(m, typeof (NonSerializedAttribute)))
					.ToDictionary(MemberNameKey);

			_onDeserialized =
				GetMethodsWithAttribute< OnDeserializedAttribute >( type );

			_onDeserializing =
				GetMethodsWithAttribute< OnDeserializingAttribute >( type );

			_onSerialized =
				GetMethodsWithAttribute< OnSerializedAttribute >( type );

			_onSerializing =
				GetMethodsWithAttribute< OnSerializingAttribute >( type );


			// Non-ISerializable types leave the constructor null, so DeserializeObject copies
			// fields instead.
			if ( !typeof ( ISerializable ).IsAssignableFrom( type ) )
				return;

			_serializableConstructor = type.GetConstructor( BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public, null,
			                                                new[] { typeof ( SerializationInfo ), typeof ( StreamingContext ) }, null );
		}

		public Dictionary< string, FieldInfo > SerializableMembers { get { return _serializableMembers; } }

		public void DeserializeObject( object obj, SerializationInfo serializationInfo, StreamingContext context )
		{
			if ( null != _serializableConstructor )
			{
				// Invoking the constructor with obj runs it against the already allocated instance
				// instead of creating a new one.
				_serializableConstructor.Invoke( obj, new object[] { serializationInfo, context } );
				return;
			}

			var serializationInfoEnumerator = serializationInfo.GetEnumerator();

			while ( serializationInfoEnumerator.MoveNext() )
			{
				var serializationEntry = serializationInfoEnumerator.Current;

				FieldInfo fieldInfo;
				// Entries with no matching field are skipped without error.
				if ( _serializableMembers.TryGetValue( serializationEntry.Name, out fieldInfo ) )
				{
					FormatterServices.PopulateObjectMembers(
						obj, new MemberInfo[] { fieldInfo }, new[] { serializationEntry.Value } );
				}
			}
		}

		public static ObjectSerializationHelper For( Type type )
		{
			ObjectSerializationHelper helper;

			if ( ObjectConstructionHelperCache.TryGetValue( type, out helper ) )
				return helper;

			helper = new ObjectSerializationHelper( type );
			// Two threads may both build a helper; the dictionary keeps the first, and any other
			// returned one is built from the same type.
			ObjectConstructionHelperCache.TryAdd( type, helper );

			return helper;
		}

		public void RaiseDeserializedEvent( object obj, StreamingContext context )
		{
			InvokeEach( _onDeserialized, obj, context );
		}

		public void RaiseDeserializingEvent( object obj, StreamingContext context )
		{
			InvokeEach( _onDeserializing, obj, context );
		}

		public void RaiseSerializedEvent( object obj, StreamingContext context )
		{
			InvokeEach( _onSerialized, obj, context );
		}

		public void RaiseSerializingEvent( object obj, StreamingContext context )
		{
			InvokeEach( _onSerializing, obj, context );
		}

		Stack< MethodInfo > GetMethodsWithAttribute< T >( Type type ) {
			var eventMethods = new Stack< MethodInfo >();

			// The walk goes from the type to its bases, so enumerating the stack yields base-class
			// callbacks first. For example, Derived and Base handlers are pushed Derived then
			// Base, and they run Base then Derived.
			for ( var currentType = type; currentType != null; currentType = currentType.BaseType )
			{
				var findMembers = currentType.FindMembers( MemberTypes.Method, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public | BindingFlags.DeclaredOnly,
				                                           ( m, c ) => m.GetCustomAttributes( (Type) c, true ).Any(), typeof ( T ) );

				// At most one callback per attribute is allowed on each class in the chain.
				if ( findMembers.Length > 1 )
					throw new SerializationException( "More than one members in type '" + currentType.Name + "' with '" + typeof ( T ).Name + "'" );

				if ( findMembers.Length == 1 )
				{
					eventMethods.Push( (MethodInfo) findMembers[ 0 ] );
				}
			}

			return eventMethods;
		}

		void InvokeEach( IEnumerable< MethodInfo > methodStack, object obj, StreamingContext context )
		{
			foreach ( var method in methodStack )
			{
				// Each callback receives the streaming context as its only argument.
				method.Invoke( obj, new object[] { context } );
			}
		}

		string MemberNameKey( MemberInfo member )
		{
			// Drops '<' characters and stops at the first '>', so "<Name>k__BackingField" becomes
			// "Name" while a plain "name" stays unchanged.
			var memberName = member.Name;
			var sb         = new StringBuilder();

			for ( var i = 0; i < memberName.Length; i++ )
			{
				if ( '>' == memberName[ i ] )
					break;

				if ( '<' != memberName[ i ] )
					sb.Append( memberName[ i ] );
			}

			return sb.ToString();
		}
	}
}
