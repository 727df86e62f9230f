using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Sellaro.Validation
{
	/// <summary>
	/// Binds an object's member to the handler that shows its validation issues.
	/// </summary>
	internal class ValidationIssueHandlerMapping
	{
		public ValidationIssueHandlerMapping(object boundObject, PropertyInfo member, IValidationIssueHandler handler)
		{
			BoundObject = boundObject;
			Member = member;
			Handler = handler;
		}

		public object BoundObject { get; private set; }
		public PropertyInfo Member { get; private set; }
		public IValidationIssueHandler Handler { get; private set; }
	}

	/// <summary>
	/// The ValidationFailed event and the issue handlers registered with a ValidationProvider.
	/// </summary>
	internal class ValidationMappings
	{
		private readonly List<ValidationIssueHandlerMapping> _mappings = new List<ValidationIssueHandlerMapping>();

		public event ValidationFailedEvent ValidationFailed;

		public IEnumerable<ValidationIssueHandlerMapping> ValidationIssueHandlerMappings
		{
			get { return _mappings; }
		}

		public void RegisterValidationIssueHandler(object obj, PropertyInfo member, IValidationIssueHandler validationIssueHandler)
		{
			_mappings.Add(new ValidationIssueHandlerMapping(obj, member, validationIssueHandler));
		}

		/// <summary>
		/// Raises ValidationFailed with all the exception's issues, and hands each handler that can
		/// handle issues those of its bound object and member.
		/// </summary>
		public void RaiseValidationEvents(ValidationException validationException)
		{
			var issues = validationException.GetAllValidationIssues().ToList();
			foreach (var mapping in _mappings.Where(m => m.Handler.CanHandleIssues))
			{
				var bound = issues.Where(i => Equals(i.Object, mapping.BoundObject) && i.MemberNames.Contains(mapping.Member.Name)).ToList();
				if (bound.Any())
					mapping.Handler.OnValidationFailed(bound);
			}
			var handler = ValidationFailed;
			if (handler != null)
				handler(issues);
		}
	}
}
