using System.ComponentModel.DataAnnotations;

namespace Sellaro.Validation.Utilities
{
	/// <summary>
	/// An attribute to be used to ensure strings are valid filenames. This is possible using this pattern [RegularExpression(@"\s*[^\\\/\'\""]\s*")] but it makes the code more difficult to read.
	/// </summary>
	[System.AttributeUsage(System.AttributeTargets.Property | System.AttributeTargets.Field, AllowMultiple = false)]
	public class FilenameAttribute : ValidationAttribute
	{
		public bool AllowNull { get; set; }

		public override bool IsValid(object value)
		{
			// Null is rejected unless AllowNull is set; empty strings go to the validator.
			if (value == null) return AllowNull;
			// Non-string values throw InvalidCastException.
			return FilenameValidator.IsValid((string)value);
		}
	}
}
