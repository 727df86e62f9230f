using System;
using System.Threading;

namespace Sellaro.Validation
{
	/// <summary>
	/// Holds the monitor of an object until disposed: using (new SellaroLock(obj)) { ... }.
	/// </summary>
	public sealed class SellaroLock : IDisposable
	{
		private readonly object _lockObject;

		public SellaroLock(object lockObject)
		{
			_lockObject = lockObject;
			Monitor.Enter(_lockObject);
		}

		public void Dispose()
		{
			Monitor.Exit(_lockObject);
		}
	}
}
