using System;
using System.ComponentModel.DataAnnotations;

namespace Sellaro.Validation.Attributes
{
	/// <summary>
	/// A marker attribute with no data; only its presence can be checked.
	/// </summary>
	public class ValidateRecursivelyAttribute : Attribute
	{
		public ValidateRecursivelyAttribute()
		{
		}
	}
}
