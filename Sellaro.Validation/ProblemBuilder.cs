using System.Collections.Generic;
using System.Linq;

namespace Sellaro.Validation
{
	/// <summary>
	/// Collects the problems that validators report, for the old (non new UI) validation path.
	/// </summary>
	public class ProblemBuilder
	{
		private readonly List<ValidationProblem> _problems = new List<ValidationProblem>();

		public ProblemBuilder Add(ValidationProblem problem)
		{
			_problems.Add(problem);
			return this;
		}

		public ProblemBuilder Add(IEnumerable<ValidationProblem> problems)
		{
			_problems.AddRange(problems);
			return this;
		}

		/// <summary>
		/// Adds a new TProblem about obj when the condition holds.
		/// </summary>
		public ProblemBuilder Problem<TProblem>(object obj, bool condition) where TProblem : ValidationProblem, new()
		{
			if (condition)
			{
				_problems.Add(new TProblem { Object = obj });
			}
			return this;
		}

		public IEnumerable<ValidationProblem> GetProblems()
		{
			return _problems;
		}

		public bool AnyProblems()
		{
			return _problems.Any();
		}
	}

	public class GenericValidationProblem : ValidationProblem
	{
		public GenericValidationProblem(string summaryText)
			: base(summaryText)
		{
		}
	}

	public class NonUniqueProblem : ValidationProblem
	{
		public NonUniqueProblem(string summaryText)
			: base(summaryText)
		{
		}
	}
}
