/*
 * Holds formatter options and a map from a type to an older assembly-qualified name.
 */
using System;
using System.Collections.Generic;

namespace Sellaro.Serialization
{
	public class JsonFormatterSettings
	{
		readonly Dictionary<Type, string> _typeMappings;

		/// <summary>
		/// Reference preservation is on by default; the other flags start false and KnownTypes
		/// starts null.
		/// </summary>
		public JsonFormatterSettings()
		{
			PreserveReferences = true;
			_typeMappings      = new Dictionary<Type, string>();
		}

		public bool                 NoWhiteSpace    { get; set; }

		[Obsolete]
		public bool                 PartialTypeNames { get; set; }
		public bool                 PreserveReferences { get; set; }
		public bool                 Pretty  { get; set; }
		public List<Type>           KnownTypes { get; set; }

		public void AddTypeMapping( Type type, string oldAssemblyQualifiedName ) {
			// Adding a second mapping for the same type throws ArgumentException.
			_typeMappings.Add( type, oldAssemblyQualifiedName );
		}

		public string GetTypeMapping( Type type ) {
			string oldTypeName;
			// Returns null when the type has no mapping.
			_typeMappings.TryGetValue( type, out oldTypeName );
			return oldTypeName;
		}
	}
}
