/*
 * Runs ThrowIfInvalid and narrows any ValidationException down to issues whose member names match
 * a handler mapping bound to the same object in ValidationProvider.PerContextInstance.
 */
using System.Linq;

namespace Sellaro.Validation
{
	public static class ValidationProviderExtensions
	{
		public static void ThrowIfUnboundInvalid(this IValidationProvider validator)
		{
			try
			{
				validator.ThrowIfInvalid();
			}
			catch (ValidationException validationException)
			{
				var dictionary = new System.Collections.Generic.Dictionary<object, System.Collections.Generic.HashSet<ValidationIssue>>();
				foreach (var pair in validationException.ValidationIssuesByObject)
				{
					var obj = pair.Key;
					var set = new System.Collections.Generic.HashSet<ValidationIssue>();
					foreach (
						var issue in
							pair.Value.Where(
								issue =>
									System.Linq.Enumerable.Any(ValidationProvider.PerContextInstance.ValidationIssueHandlerMappings,
										mapping => Equals(mapping.BoundObject, obj) && issue.MemberNames.Contains(mapping.Member.Name))))
						set.Add(issue);
					// Objects left with no matching issues are dropped.
					if (set.Any())
						dictionary.Add(obj, set);
				}
				// If nothing survives the filter, the original exception is swallowed and the call
				// returns normally.
				if (dictionary.Any())
					throw new ValidationException(dictionary);
			}
		}
	}
}
