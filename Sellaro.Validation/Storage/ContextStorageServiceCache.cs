/*
 * Caches a factory's result in ContextStorage under the delegate's type name, but skips the cache
 * inside a serializable transaction.
 */
using System;
using System.Transactions;

namespace Sellaro.Validation.Storage
{
	public class ContextStorageServiceCache : IServiceCache
	{
		public T Get<T>(Func<T> get)
			where T : class
		{
			if (Transaction.Current == null ||
			    Transaction.Current.IsolationLevel != IsolationLevel.Serializable)
			{
                var key = get.GetType().Name;
				var result = (T)ContextStorage.Get(key);

                // A null result is never stored, so the factory runs again on the next call.
                if (result == null)
                {
                    result = get();
                    ContextStorage.Set(key, result);
                }

                return result;
            }

            return get();
		}
	}
}
