using System.Web;

namespace Sellaro.Validation.Storage
{
	/// <summary>
	/// Keeps values in the current ASP.NET session, so they outlast a single request; failures are
	/// not caught.
	/// </summary>
	public class HttpSessionStorageProvider : StorageProvider
	{
		public override object Get(string key)
		{
			return HttpContext.Current.Session[key];
		}

		public override void Set(string key, object value)
		{
			HttpContext.Current.Session[key] = value;
		}

		public override void Clear()
		{
			HttpContext.Current.Session.Clear();
		}
	}
}
