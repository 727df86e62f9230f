using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;

namespace Sellaro.Validation
{
	/// <summary>
	/// Base for attribute-style validation issues; marked obsolete in favour of IValidatableObject
	/// and ValidationAttributes.
	/// </summary>
	[Serializable]
	[Obsolete("Please use IValidatableObject and ValidationAttributes instead")]
	public abstract class ValidationProblem : System.Attribute
	{
		protected ValidationProblem([Localizable(true)] String summaryText)
		{
			SummaryText = summaryText;
		}

		/// <summary>
		/// Sets the obsolete ItemId as well as the summary text.
		/// </summary>
		protected ValidationProblem(String summaryText, int itemId)
		{
			SummaryText = summaryText;
			ItemId = itemId;
		}

		[Obsolete]
		public int ItemId { get; set; }

		public String SummaryText { get; set; }

		[Obsolete]
		public String ItemIdString { get; set; }

		// Include a reference to the validated element/etc
		public object Object { get; internal set; }

		/// <summary> If true do not display this issue in the ui </summary>
		public bool IsRedundantInNewUi { get; internal set; }

		/// <summary>
		/// Set only from within this assembly, like Object and IsRedundantInNewUi.
		/// </summary>
		public ValidationResult ValidationResult { get; internal set; }
	}
}
