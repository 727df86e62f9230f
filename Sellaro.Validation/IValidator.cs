using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;

namespace Sellaro.Validation
{
	/// <summary>
	/// Implementers record validation problems on the given ProblemBuilder and return a builder.
	/// </summary>
	public interface IValidator
	{
		ProblemBuilder Validate(ProblemBuilder pb);
	}
}
