/*
 * Keeps values in a dictionary private to each thread; every method calls EnsureItems first,
 * because a [ThreadStatic] field is null on each thread until assigned there. A missing key reads
 * as null.
 */
using System.Collections.Generic;

namespace Sellaro.Validation.Storage
{
	public class ThreadStaticStorageProvider : StorageProvider
	{
		[System.ThreadStatic]
		private static Dictionary<object, object> _items;

		public override void Clear()
		{
			EnsureItems();
			_items.Clear();
		}

		public override object Get(string key)
		{
			EnsureItems();
			if (!_items.ContainsKey(key))
				return null;
			return _items[key];
		}

		public override void Set(string key, object value)
		{
			EnsureItems();
			_items[key] = value;
		}

		private static void EnsureItems()
		{
			if (_items == null)
				_items = new Dictionary<object, object>();
		}
	}
}
