using System.Diagnostics.CodeAnalysis;

namespace Sellaro.Validation.Storage
{
	/// <summary>
	///     Provides a facility to store data in an application maintained location.
	/// </summary>
	[SuppressMessage("Microsoft.Naming", 
		"CA1716:IdentifiersShouldNotMatchKeywords", 
		MessageId = "Set", 
		Justification = "We're using it as a verb, not a keyword or anything.")]
	public abstract class StorageProvider
	{
		/// <summary>
		///     Gets the value held at the specified key.
		/// </summary>
		/// <param name="key">The key for the item to retrieve.</param>
		public abstract object Get(string key);

		/// <summary>
		///     Stores the sepcified value at the specified key.
		/// </summary>
		/// <param name="key">The key where the item should be stored.</param>
		/// <param name="value">The value to store.</param>
		public abstract void Set(string key, object value);

		/// <summary>
		///     Clears the storage slot.
		/// </summary>
		public abstract void Clear();
	}
}
