/*
 * Adds a ForEach over any sequence and cached reflection lookups of the attributes on members.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Sellaro.Validation
{
	public static class EnumerableExtensions
	{
		public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
		{
			foreach (var item in items)
				action(item);
		}
	}

	public static class MemberInfoExtensions
	{
		/// <summary>
		/// Keyed by member and attribute type; entries are never removed, so the cache grows with
		/// each distinct pair asked for.
		/// </summary>
		private static readonly ConcurrentDictionary<Tuple<MemberInfo, Type>, object[]> AttributeCache =
			new ConcurrentDictionary<Tuple<MemberInfo, Type>, object[]>();

		/// <summary>
		/// The member's attributes of type T (inherited ones too), looked up once per member and type.
		/// </summary>
		public static IEnumerable<T> GetCustomAttributesCached<T>(this MemberInfo member) where T : Attribute
		{
			// GetOrAdd may run the lookup more than once when threads race, but only one array is
			// kept for the key.
			return AttributeCache.GetOrAdd(Tuple.Create(member, typeof(T)),
				key => Attribute.GetCustomAttributes(key.Item1, key.Item2, true)).Cast<T>();
		}

		public static T GetCustomAttributeCached<T>(this MemberInfo member) where T : Attribute
		{
			return member.GetCustomAttributesCached<T>().FirstOrDefault();
		}
	}
}
