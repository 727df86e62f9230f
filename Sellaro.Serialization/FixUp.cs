/*
 * Base for a deferred write of one member value into Object, applied by DoFixUp.
 */
using System.Reflection;

namespace Sellaro.Serialization {
	internal abstract class FixUp
	{
		public MemberInfo Member { get; set; }
		public object     Object { get; set; }
		public string     MemberName { get; set; }

		public abstract void DoFixUp();
	}
}
