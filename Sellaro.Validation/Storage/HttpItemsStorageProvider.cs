/*
 * Stores values in the current HTTP request's Items collection, so they live for one request. Get
 * and Set wrap any failure, such as a missing HttpContext.Current, in InvalidOperationException;
 * Clear does not.
 */
using System;
using System.Web;

namespace Sellaro.Validation.Storage
{
	public class HttpItemsStorageProvider : StorageProvider
	{
		public override object Get(string key)
		{
			try
			{
				return HttpContext.Current.Items[key];
			}
			catch (Exception ex)
			{
                throw new InvalidOperationException("Cannot retrieve object as no HttpContext.Current", ex);
			}
		}

		public override void Set(string key, object value)
		{
			try
			{
				HttpContext.Current.Items[key] = value;
			}
            catch (Exception ex)
            {
                throw new InvalidOperationException("Cannot retrieve object as no HttpContext.Current", ex);
			}
		}

		public override void Clear()
		{
            HttpContext.Current.Items.Clear();
		}
	}
}
