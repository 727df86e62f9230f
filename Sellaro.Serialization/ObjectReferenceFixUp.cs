/*
 * Sets Member on Object to the real object that an IObjectReference resolves to, using the stored
 * context.
 */
using System.Reflection;
using System.Runtime.Serialization;

namespace Sellaro.Serialization {
	internal class ObjectReferenceFixUp : FixUp
	{
		readonly IObjectReference _objectReference;
		readonly StreamingContext _context;

		public ObjectReferenceFixUp( IObjectReference objectReference, StreamingContext context )
		{
			_objectReference = objectReference;
			_context         = context;
		}

		public override void DoFixUp()
		{
			// GetRealObject is called only when the fix-up runs, not at construction.
			FormatterServices.PopulateObjectMembers(
				Object, new MemberInfo[] { Member }, new[] { _objectReference.GetRealObject( _context ) } );
		}
	}
}
