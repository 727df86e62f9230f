/*
 * Keeps values in one static dictionary shared by every thread and instance, created lazily by
 * EnsureItems; a missing key reads as null.
 */
using System.Collections.Generic;
using System.Runtime.Remoting.Messaging;

namespace Sellaro.Validation.Storage
{
	public class ImportStorageProvider : StorageProvider
	{
		private static Dictionary<object, object> _items;

		/// <summary>
		/// Empties the shared dictionary for all instances at once.
		/// </summary>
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
