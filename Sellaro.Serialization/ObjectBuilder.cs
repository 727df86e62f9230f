/*
 * Collects deserialized member values for one object and turns them into an instance.
 * SetObjectType must be called before BuildObject, because it creates the uninitialized instance.
 * When ObjectId is nonzero, SetObjectType also caches that instance with the deserializer, so
 * ObjectId must be set first. BuildObject then raises the deserializing callbacks, fills the
 * members, swaps in the real object for IObjectReference types and raises the deserialized
 * callbacks.
 */
using System;
using System.Reflection;
using System.Runtime.Serialization;


namespace Sellaro.Serialization
{
	class ObjectBuilder
	{
		readonly JsonDeserializer      _deserializer;
		readonly SerializationInfo     _serializationInfo;
		object                         _obj;

		public ObjectBuilder( JsonDeserializer deserializer, Type type )
		{
			_deserializer      = deserializer;
			// A null type falls back to object until SetObjectType replaces it.
			_serializationInfo = new SerializationInfo( type ?? typeof( object ), new FormatterConverter() );
		}

		public int ObjectId { get; set; }

		public Type ObjectType { get { return _serializationInfo.ObjectType; } }

		ObjectSerializationHelper ObjectHelper { get { return ObjectSerializationHelper.For( ObjectType ); } }

		public void AddMember( string memberName, object value, Type memberType = null )
		{
			if ( null == memberType )
			{
				_serializationInfo.AddValue( memberName, value );
			}
			else
				_serializationInfo.AddValue( memberName, value, memberType );
		}

		public object BuildObject()
		{
			ObjectHelper.RaiseDeserializingEvent( _obj, _deserializer.Context );
			ObjectHelper.DeserializeObject( _obj, _serializationInfo, _deserializer.Context );

			if ( _obj is IObjectReference )
			{
				_obj = ( _obj as IObjectReference ).GetRealObject( _deserializer.Context );
				// The replacement is cached under the same id as the placeholder.
				_deserializer.CacheObject( _obj, ObjectId );
			}

			ObjectHelper.RaiseDeserializedEvent( _obj, _deserializer.Context );

			return _obj;
		}

		public Type GetMemberType( string memberName )
		{
			FieldInfo serializableMember = null;

			// Returns null for names that are not serializable fields of the type.
			if ( !ObjectHelper.SerializableMembers.TryGetValue( memberName, out serializableMember ) )
				return null;

			return GetMemberType( serializableMember );
		}

		public void SetObjectType( Type type )
		{
			_serializationInfo.SetType( type );

			_obj = FormatterServices.GetUninitializedObject( _serializationInfo.ObjectType );

			if ( ObjectId != 0 )
				_deserializer.CacheObject( _obj, ObjectId );
		}

		Type GetMemberType( MemberInfo memberInfo )
		{
			if ( memberInfo is FieldInfo )
				return ( memberInfo as FieldInfo ).FieldType;

			if ( memberInfo is PropertyInfo )
				return ( memberInfo as PropertyInfo ).PropertyType;

			throw new ArgumentException( "Cannot deserialize this type of member!" );
		}
	}
}
