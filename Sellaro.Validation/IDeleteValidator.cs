using System.Linq.Expressions;

namespace Sellaro.Validation
{
	/// <summary>
	/// Implementers record problems with their deletion on the given ProblemBuilder and return a
	/// builder.
	/// </summary>
	public interface IDeleteValidator
	{
		ProblemBuilder ValidateDeletion(ProblemBuilder pb);
	}
}
