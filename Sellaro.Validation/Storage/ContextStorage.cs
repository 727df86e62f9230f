namespace Sellaro.Validation.Storage
{
	/// <summary>
	/// Provides access to the global context storage.
	/// </summary>
	public static class ContextStorage
	{
		/// <summary>
		/// Gets or sets the Context storage provider.
		/// </summary>
		public static StorageProvider Provider
		{
			get { return _provider; }
			set { _provider = value; }
		}

		/// <summary>
		/// A missing key returns null, so casting to a value type throws; use the overload with a
		/// default.
		/// </summary>
		public static T Get<T>(string key)
		{
			return (T) Provider.Get(key);
		}

		public static object Get(string key)
		{
			return Get<object>(key);
		}

		public static T Get<T>(string key, T defaultValue)
		{
			// The default applies only when the stored value is null, not when it is of another
			// type.
			return (T) (Provider.Get(key) ?? defaultValue);
		}

		public static void Set(string key, object value)
		{
			Provider.Set(key, value);
		}

		public static void Clear()
		{
			// Uses the field directly, matching Provider since the setter writes the same field.
			_provider.Clear();
		}

		/// <summary>
		/// Defaults to per-thread storage; replace Provider before use to scope data per call or
		/// request.
		/// </summary>
		private static StorageProvider _provider = new ThreadStaticStorageProvider();
	}
}
