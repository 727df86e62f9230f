/*
 * Accepts a string that is a DNS host name, or an IPv4 address when ipAllowed is true; null, empty
 * and non-string values pass.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Sellaro.Validation.Attributes
{
	public class UriHostNameAttribute : ValidationAttribute
	{
		public UriHostNameAttribute(Boolean ipAllowed = true)
		{
			_ipAllowed = ipAllowed;
		}

		private readonly Boolean _ipAllowed;
		public Boolean IpAllowed { get { return _ipAllowed; } }

		public override Boolean IsValid(Object value)
		{
			var input = value as String;
			if (String.IsNullOrEmpty(input))
				return true;

			var type = Uri.CheckHostName(input);
			// IPv6 addresses always fail.
			return type == UriHostNameType.Dns || (_ipAllowed && type == UriHostNameType.IPv4);
		}
	}
}
