using System.ComponentModel;

namespace Sellaro.Validation.Storage
{
	/// <summary>
	/// Provides access to the per Session Context.
	/// </summary>
	[Localizable(false)]
	public static class SessionStorage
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
		/// Throws on a missing key when T is a value type; use the defaulting overload.
		/// </summary>
		public static T Get<T>(string key)
		{
			return (T) Provider.Get(key);
		}

		public static object Get(string key)
		{
			return Provider.Get(key);
		}

		public static T Get<T>(string key, T defaultValue)
		{
			// The default applies only when the stored value is null.
			return (T) (Provider.Get(key) ?? defaultValue);
		}

		public static void Set(string key, object value)
		{
			Provider.Set(key, value);
		}

		public static void Clear()
		{
			Provider.Clear();
		}

		/// <summary>
		/// Defaults to per-thread storage, not session storage, until Provider is replaced.
		/// </summary>
		private static StorageProvider _provider = new ThreadStaticStorageProvider();
	}
}
