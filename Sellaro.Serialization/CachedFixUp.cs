/*
 * Sets Member on Object to the object cached under an id, which is looked up only when DoFixUp
 * runs.
 */
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;

namespace Sellaro.Serialization {
	internal class CachedFixUp : FixUp
	{
		readonly int                      _id;
		readonly Dictionary<int, object> _objectCache;

		public CachedFixUp( Dictionary<int, object> objectCache, int id )
		{
			_id          = id;
			_objectCache = objectCache;
		}

		public override void DoFixUp()
		{
			// A missing id throws KeyNotFoundException.
			FormatterServices.PopulateObjectMembers( Object, new MemberInfo[] { Member },
													 new[] { _objectCache[_id] } );
		}
	}
}
