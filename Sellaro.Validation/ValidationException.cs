/*
 * An exception that carries validation failures in one of two forms: a list of ValidationProblem
 * objects, or sets of ValidationIssue grouped by the object they concern. Each constructor fills
 * one form and leaves the other empty. Message is built on every read by joining issue error
 * messages first, then problem summaries. Because it is built on demand, it also reflects problems
 * taken out later through RemoveProblem.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Sellaro.Validation
{
	public class ValidationException : Exception
	{
		private readonly IDictionary<object, HashSet<ValidationIssue>> _validationIssuesByObject = new Dictionary<object, HashSet<ValidationIssue>>();
		private readonly List<ValidationProblem> _problems = new List<ValidationProblem>();

		public ValidationException(IEnumerable<ValidationProblem> problems)
			: base(string.Empty)
		{
			_problems.AddRange(problems);
		}

		public ValidationException(ValidationProblem problem)
			: base(string.Empty)
		{
			_problems.Add(problem);
		}

		[Obsolete("This probably doesn't do what you want, so don't use it!")]
		public ValidationException(string message, ValidationProblem problem)
			: base(message)
		{
			_problems.Add(problem);
		}

		public ValidationException(IDictionary<object, HashSet<ValidationIssue>> validationIssuesByObject)
			: base(string.Empty)
		{
			// Keeps the caller's dictionary itself rather than copying it, so later changes to
			// that dictionary show through the issue accessors and Message.
			_validationIssuesByObject = validationIssuesByObject;
		}

		public ValidationException(string message)
			: base(string.Empty)
		{
			_problems.Add(new GenericValidationProblem(message));
		}

		public bool AlreadyShown { get; set; }

		public IEnumerable<ValidationProblem> Problems
		{
			get { return _problems; }
		}

		public IEnumerable<KeyValuePair<object, HashSet<ValidationIssue>>> ValidationIssuesByObject
		{
			// Drops objects whose issue set is empty, so Message lists only objects that actually
			// have issues.
			get { return _validationIssuesByObject.Where(x => x.Value.Count > 0); }
		}

		public override string Message
		{
			get
			{
				// With no base message, issues "A" and "B" give "Problems: A; B". A non-blank base
				// message is put in front, separated by " - ".
				return string.IsNullOrWhiteSpace(base.Message)
						? "Problems: " + string.Join("; ", AllMessages)
						: base.Message + " - Problems: " + string.Join("; ", AllMessages);
			}
		}

		private IEnumerable<string> AllMessages
		{
			get { return ValidationIssueMessages.Concat(ProblemMessages); }
		}

		private IEnumerable<string> ValidationIssueMessages
		{
			get { return ValidationIssuesByObject.SelectMany(x => x.Value.Select(y => y.ErrorMessage)); }
		}

		private IEnumerable<string> ProblemMessages
		{
			get { return Problems.Select(p => p.SummaryText); }
		}

		public IEnumerable<ValidationIssue> GetValidationIssues(object obj)
		{
			if (_validationIssuesByObject.ContainsKey(obj))
				return _validationIssuesByObject[obj];
			return Enumerable.Empty<ValidationIssue>();
		}

		public IEnumerable<ValidationIssue> GetAllValidationIssues()
		{
			return _validationIssuesByObject.SelectMany(x => x.Value);
		}

		public IEnumerable<string> GetDatabaseIndexOrConstraintNames()
		{
			// Issues without a constraint name are skipped. A name shared by several issues is
			// returned once per issue.
			return _validationIssuesByObject.SelectMany(x => x.Value).Where(i => i.DatabaseIndexOrConstraintName != null).Select(i => i.DatabaseIndexOrConstraintName);
		}

		public void RemoveProblem(ValidationProblem validationProblem)
		{
			_problems.Remove(validationProblem);
		}
	}
}
