using System.Collections.Generic;

namespace Sellaro.Validation
{
	/// <summary>
	/// Allows InteractionServices to handle ValidationIssues in a context specific manner.
	/// </summary>
	public interface IValidationIssueHandler
	{
		/// <summary>
		/// Called when validtion fails so validation issues can be handled.
		/// </summary>
		/// <param name="issues">The list of issues discovered by the validators.</param>

		void OnValidationFailed(IEnumerable<ValidationIssue> issues);

		/// <summary>
		/// Indicates that the InteractionService will expose a means to notify the calling code of issues discovered by the validators.
		/// </summary>
		bool CanHandleIssues { get; }
	}
}
