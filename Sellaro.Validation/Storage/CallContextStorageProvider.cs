/*
 * Keeps key-value pairs in one dictionary held in the logical call context, so values follow the
 * logical call flow rather than one thread. Set creates the dictionary on first use, and Get
 * returns null when the dictionary or key is missing.
 */
using System.Collections.Generic;
using System.Runtime.Remoting.Messaging;

namespace Sellaro.Validation.Storage
{
	public class CallContextStorageProvider : StorageProvider
	{
		private const string CallContextDataKey = "{47E27AF3-EB38-41A5-B51A-05835389843B}";

		public override object Get(string key)
		{
			var dictionary = (Dictionary<string, object>) CallContext.LogicalGetData(CallContextDataKey);

			if (dictionary == null)
				return null;

			object result;
			dictionary.TryGetValue(key, out result);

			return result;
		}

		public override void Set(string key, object value)
		{
			var dictionary = (Dictionary<string, object>) CallContext.LogicalGetData(CallContextDataKey);

			if (dictionary == null)
			{
				dictionary = new Dictionary<string, object>();
				CallContext.LogicalSetData(CallContextDataKey, dictionary);
			}

			dictionary[key] = value;
		}

		/// <summary>
		/// Frees the whole slot, so the next Set starts a new dictionary.
		/// </summary>
		public override void Clear()
		{
			CallContext.FreeNamedDataSlot(CallContextDataKey);
		}
	}
}
