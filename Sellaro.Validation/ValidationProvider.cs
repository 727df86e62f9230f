/*
 * Collects validation results for the current context, and PerContextInstance hands out one
 * ValidationProvider per ContextStorage slot. Validate, ValidateMany and ValidateDeletion use
 * reflection to run attribute, IValidatableObject and IValidator checks. Results are recorded both
 * as ValidationIssue sets per object and as legacy ValidationProblem objects in a problem builder.
 * Callers can also add issues directly or report database constraint violations, which are mapped
 * back to the object and property that were validated under that constraint. ThrowIfInvalid and
 * GetValidationExceptionAndClear turn the store chosen by Using.NewValidation into a
 * ValidationException, then reset the issue and problem stores.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Web;
using Sellaro.Validation.Attributes;
using Sellaro.Validation.Storage;

namespace Sellaro.Validation
{
	public class ValidationProvider : IValidationProvider
	{
		private const string PerContextInstanceKey = "{04561C34-C399-4E52-9341-0A4B8942A9AA}";

		public static ValidationProvider PerContextInstance
		{
			get
			{
				// Created on first read and stored under a fixed key. Later reads in the same
				// storage context get the same instance, along with the issues it has gathered so
				// far.
				var instance = (ValidationProvider)ContextStorage.Get(PerContextInstanceKey);
				if (instance == null)
				{
					instance = new ValidationProvider();
					ContextStorage.Set(PerContextInstanceKey, instance);
				}
				return instance;
			}
		}
		public ValidationMessageProvider MessageProvider { get; set; }
		private ValidationProvider()
		{
			MessageProvider = new ValidationMessageProvider();
		}

		/// <summary>
		/// Key for issues that belong to no particular object, such as AddIssue(string) and
		/// ambiguous constraint violations. These are reported under this key in the exception.
		/// </summary>
		private static readonly object NoObjectKey = new object();
		/// <summary>
		/// Legacy problem list, used when Using.NewValidation is false. On reset it is replaced
		/// with a new builder rather than emptied.
		/// </summary>
		private ProblemBuilder _nonNewUiProblemBuilder = new ProblemBuilder();

		private readonly ValidationMappings _validationMappings = new ValidationMappings();
		private readonly IDictionary<object, HashSet<ValidationIssue>> _issuesByObject = new Dictionary<object, HashSet<ValidationIssue>>();
		/// <summary>
		/// Issues registered before validation runs. Validate copies them into the object's issue
		/// set on every call, and ClearIssuesAndProblems does not remove them.
		/// </summary>
		private readonly IDictionary<object, List<ValidationIssue>> _preValidationIssuesByObject = new Dictionary<object, List<ValidationIssue>>();

		/// <summary>
		/// Filled by Validate and read by DatabaseConstraintViolated. It is also left untouched by
		/// ClearIssuesAndProblems.
		/// </summary>
		private readonly ObjectsByDatabaseConstraint _validatedObjectsByDatabaseConstraint = new ObjectsByDatabaseConstraint();

		private void CheckThisIsTheCorrectValidationProvider()
		{
		}

		public void ValidateDeletion(IEnumerable<object> deletedObjects)
		{
			deletedObjects.ForEach(ValidateDeletion);
		}

		public void ValidateDeletion(object deletedObject)
		{
			CheckThisIsTheCorrectValidationProvider();
			// Related objects on properties marked ValidateOnDelete are run through the normal
			// Validate, so their issues are collected alongside the deletion check.
			var propertiesWithValidateOnDeleteAttributes =
				deletedObject.GetType()
				             .GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
							 .Where(p => Attribute.GetCustomAttribute(p, typeof(ValidateOnDeleteAttribute)) != null);
			foreach (var propertyInfo in propertiesWithValidateOnDeleteAttributes)
			{
				var value = propertyInfo.GetValue(deletedObject, null);
				if (value != null)
				{
					Validate(value);
				}
			}

			var deleteValidator = deletedObject as IDeleteValidator;
			if (deleteValidator != null)
			{
				var builder = deleteValidator.ValidateDeletion(new ProblemBuilder());

				// methods using DeletionValidatorFor will call AddProblem( ... IsRedundantInNewUi = true), since they are a hack for
				// the prenewui world, so they don't need migrating in the newui world
				_nonNewUiProblemBuilder.Add(builder.GetProblems());

				ConvertProblemsToValidationIssues(builder.GetProblems().Where(x => x.IsRedundantInNewUi == false));
			}
		}

		public bool Validate(object obj)
		{
			CheckThisIsTheCorrectValidationProvider();
			// Fetching the set up front creates an empty entry for every validated object, even a
			// valid one. GetValidationExceptionAndClear filters these empty entries out.
			var currentObjectsIssues = GetValidationIssues(obj);

			var validationContext = new ValidationContext(obj, null, null);

			var isValid = true;
			foreach (var property in obj.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
			{
				var validationAttributes = property.GetCustomAttributesCached<ValidationAttribute>();
				if (validationAttributes.Any())
				{
					var value = property.GetValue(obj, null);
					foreach (var validationAttribute in validationAttributes)
					{
						// Set for each attribute because one context instance is shared by all
						// properties of the object.
						validationContext.MemberName = property.Name;
						validationContext.DisplayName = property.Name;
						var result = validationAttribute.GetValidationResult(value, validationContext);
						isValid &= result == null;
						if (result != null)
						{
							// The message provider may rewrite the error text before the issue is
							// stored.
							MessageProvider.Apply(validationAttribute, result, validationContext);
							currentObjectsIssues.Add(new ValidationIssue(obj, result, null));
						}
					}
				}

				// The nested value gets its own issue set, and its result does not affect this
				// method's return value. A collection is validated as an object first and then
				// element by element.
				if (property.GetCustomAttributeCached<ValidateRecursivelyAttribute>() != null)
				{
					var value = property.GetValue(obj, null);
					if (value != null)
					{
						Validate(value);
						if(value is IEnumerable)
						{
							ValidateMany((IEnumerable)value);
						}
					}
				}

				// Constraint bookkeeping only happens inside a web request. Without it,
				// DatabaseConstraintViolated cannot pin a violation to a property.
				if (HttpContext.Current != null)
				{
					var databaseConstraintAttributes = property.GetCustomAttributesCached<DatabaseConstraintAttribute>();
					if (databaseConstraintAttributes.Any())
					{
						foreach (var databaseConstraintAttribute in databaseConstraintAttributes)
						{
							_validatedObjectsByDatabaseConstraint.Add(databaseConstraintAttribute.IndexOrConstraintName, obj, property.Name);
						}
					}
				}
			}

			var validatableObject = obj as IValidatableObject;
			if (validatableObject != null)
			{
				var validationResults = validatableObject.Validate(validationContext).ToList();
				validationResults.ForEach(x => currentObjectsIssues.Add(new ValidationIssue(obj, x, null)));
				isValid &= !validationResults.Any();
			}

			var validator = obj as IValidator;
			if (validator != null)
			{
				var problemBuilder = validator.Validate(new ProblemBuilder());

				// methods using DeletionValidatorFor will call AddProblem( ... IsRedundantInNewUi = true)
				// which are a hack for prenewui world, so don't make sense in the newui world where we don't
				// do any preemptive validation
				_nonNewUiProblemBuilder.Add(problemBuilder.GetProblems());

				// The return value counts every problem, including ones flagged IsRedundantInNewUi
				// that are never turned into issues.
				isValid &= !problemBuilder.AnyProblems();

				var newUiProblems = problemBuilder.GetProblems().Where(x => x.IsRedundantInNewUi == false);
				ConvertProblemsToValidationIssues(newUiProblems);
			}

			List<ValidationIssue> preValidationIssues;
			// Any pre-validation issue makes the object invalid, even if every other check passed.
			if (_preValidationIssuesByObject.TryGetValue(obj, out preValidationIssues))
			{
				foreach (var preValidationIssue in preValidationIssues)
				{
					currentObjectsIssues.Add(preValidationIssue);
					isValid = false;
				}
			}

			return isValid;
		}

		/// <summary>
		/// Get-or-create: returns the live set held in _issuesByObject, so callers add issues to it
		/// directly.
		/// </summary>
		private HashSet<ValidationIssue> GetValidationIssues(object obj)
		{
			CheckThisIsTheCorrectValidationProvider();

			HashSet<ValidationIssue> objectIssues;
			if (_issuesByObject.TryGetValue(obj, out objectIssues))
				return objectIssues;

			objectIssues = new HashSet<ValidationIssue>();
			_issuesByObject.Add(obj, objectIssues);
			return objectIssues;
		}

		public bool ValidateMany(IEnumerable objects)
		{
			var isValid = true;
			foreach (var obj in objects)
			{
				// Uses &= rather than short-circuiting, so every object is still validated after
				// one fails.
				isValid &= Validate(obj);
			}
			return isValid;
		}

		private void AddIssue(object obj, ValidationIssue issue)
		{
			GetValidationIssues(obj).Add(issue);
		}

		private void AddIssue(ValidationIssue issue)
		{
			GetValidationIssues(NoObjectKey).Add(issue);
		}

		public void AddIssue(object obj, ValidationResult result)
		{
			AddIssue(obj, new ValidationIssue(obj, result, null));
		}

		public void ThrowIfInvalid()
		{
			var validationException = GetValidationExceptionAndClear();
			if (validationException != null)
				throw validationException;
		}

		public ValidationException GetValidationExceptionAndClear()
		{
			try
			{
				CheckThisIsTheCorrectValidationProvider();

				// Only one store is reported, picked by the call-context flag. Issues are used in
				// the new mode, legacy problems otherwise.
				if (Using.NewValidation)
				{
					// Ignore any empty entries.
					if (_issuesByObject.Any(x => x.Value.Any()))
					{
						return new ValidationException(_issuesByObject.Where(x => x.Value.Any()).ToDictionary(x => x.Key, x => x.Value));
					}
				}
				else
				{
					if (_nonNewUiProblemBuilder.AnyProblems())
					{
						return new ValidationException(_nonNewUiProblemBuilder.GetProblems());
					}
				}

				return null;
			}
			finally
			{
				// Runs in finally, so both stores reset whether or not an exception object comes
				// back. An immediate second call therefore returns null.
				ClearIssuesAndProblems();
			}
		}

		private void ClearIssuesAndProblems()
		{
			_issuesByObject.Clear();
			_nonNewUiProblemBuilder = new ProblemBuilder();
		}

		public void AddIssue(object obj, string message)
		{
			AddIssue(obj, new ValidationResult(message));
		}

		public void AddIssue(string message)
		{
			AddIssue(NoObjectKey, message);
		}

		public void AddPreValidationIssue(object obj, ValidationResult validationResult)
		{
			// Outside a web request the issue is silently dropped.
			if (HttpContext.Current == null)
				return;

			List<ValidationIssue> preValidationIssues;
			if (_preValidationIssuesByObject.TryGetValue(obj, out preValidationIssues))
			{
				preValidationIssues.Add(new ValidationIssue(obj, validationResult, null));
				return;
			}

			_preValidationIssuesByObject.Add(obj, new List<ValidationIssue> { new ValidationIssue(obj, validationResult, null) });
		}

		public void AddPreValidationIssue<T, TProp>(T obj, Expression<Func<T, TProp>> memberAccessExpression, string message)
		{
			var validationResult = ValidationResultFactory.Create(obj, memberAccessExpression, message);
			AddPreValidationIssue(obj, validationResult);
		}

		public void AddIssue<T, TProp>(T obj, Expression<Func<T, TProp>> memberAccessExpression, string message)
		{
			var validationResult = ValidationResultFactory.Create(obj, memberAccessExpression, message);
			AddIssue(obj, validationResult);
		}

		private void ConvertProblemsToValidationIssues(IEnumerable<ValidationProblem> validationProblems)
		{
			// Problems are grouped by their object. Problems with a null object are filed under
			// NoObjectKey.
			var problemsByObject = validationProblems.GroupBy(p => p.Object);
			foreach (var group in problemsByObject)
			{
				var groupObject = (group.Key ?? NoObjectKey);

				// For the NoObjectKey group this reflects over a plain object, which has no
				// properties, so those problems never get a member name.
				var allProps = groupObject.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
				var propertiesByProblemType = new Dictionary<Type, PropertyInfo>();
				foreach (var prop in allProps)
				{
					foreach (var attrib in prop.GetCustomAttributesCached<ValidationProblem>())
					{
						// Maps each ValidationProblem-derived attribute type to the property
						// carrying it. Dictionary.Add throws ArgumentException if two properties
						// carry the same attribute type.
						propertiesByProblemType.Add(attrib.GetType(), prop);
					}
				}

				foreach (var validationProblem in group)
				{
					if (validationProblem.ValidationResult != null)
					{
						AddIssue(groupObject, validationProblem.ValidationResult);
					}
					else
					{
						PropertyInfo relevantProp;
						// Matched by the problem's runtime type, so a problem type placed as an
						// attribute on a property is reported against that property.
						if (propertiesByProblemType.TryGetValue(validationProblem.GetType(), out relevantProp))
						{
							var result = new ValidationResult(validationProblem.SummaryText, new[] { relevantProp.Name });
							AddIssue(groupObject, result);
						}
						else
						{
							var result = new ValidationResult(validationProblem.SummaryText);
							AddIssue(groupObject, result);
						}
					}
				}
			}
		}

		public void DatabaseConstraintViolated(string indexOrConstraintName, string message = null)
		{
			if (message == null)
			{
				message = MessageProvider.DatabaseConstraintViolatedDefaultMessage(indexOrConstraintName);
			}
			var candidates = _validatedObjectsByDatabaseConstraint.GetObjectsFor(indexOrConstraintName).ToList();
			// If only one object/property pair was validated under this constraint name, the issue
			// is attached to it. If there are none, or two objects share the name, the issue goes
			// under NoObjectKey with only the constraint name.
			if (candidates.Count == 1)
			{
				var objectAndMember = candidates.First();
				var validationIssue = new ValidationIssue(objectAndMember.Object, new ValidationResult(message, new[] { objectAndMember.MemberName }), indexOrConstraintName);
				AddIssue(objectAndMember.Object, validationIssue);
			}
			else
			{
				var validationIssue = new ValidationIssue(message, indexOrConstraintName);
				AddIssue(validationIssue);
			}

			// The legacy builder always gets a NonUniqueProblem, whichever branch ran above.
			_nonNewUiProblemBuilder.Add(new NonUniqueProblem(message));
		}

		public void RaiseValidationEvents(ValidationException validationException)
		{
			_validationMappings.RaiseValidationEvents(validationException);
		}

		internal class ObjectsByDatabaseConstraint
		{
			/// <summary>
			/// For each constraint name, the distinct object/property pairs validated under it.
			/// Validating the same object twice adds no second candidate.
			/// </summary>
			private readonly IDictionary<string, HashSet<ObjectAndMember>> _dictionary = new Dictionary<string, HashSet<ObjectAndMember>>();

			internal class ObjectAndMember
			{
				private readonly object _object;
				private readonly string _memberName;

				public ObjectAndMember(object obj, string memberName)
				{
					_object = obj;
					_memberName = memberName;
				}

				public object Object
				{
					get { return _object; }
				}

				public string MemberName
				{
					get { return _memberName; }
				}

				private bool Equals(ObjectAndMember other)
				{
					// Two entries are equal when their objects are equal and their member names
					// match exactly.
					return Equals(Object, other.Object) && string.Equals(MemberName, other.MemberName);
				}

				public override bool Equals(object obj)
				{
					if (ReferenceEquals(null, obj)) return false;
					if (ReferenceEquals(this, obj)) return true;
					if (obj.GetType() != GetType()) return false;
					return Equals((ObjectAndMember)obj);
				}

				public override int GetHashCode()
				{
					unchecked
					{
						// Combines both hashes with the multiplier 397. A null part counts as 0,
						// consistent with Equals.
						return ((Object != null ? Object.GetHashCode() : 0) * 397) ^ (MemberName != null ? MemberName.GetHashCode() : 0);
					}
				}
			}


			public void Add(string indexOrConstraintName, object obj, string memberName)
			{
				var objectAndMember = new ObjectAndMember(obj, memberName);
				if (_dictionary.ContainsKey(indexOrConstraintName))
				{
					_dictionary[indexOrConstraintName].Add(objectAndMember);
				}
				else
				{
					_dictionary.Add(indexOrConstraintName, new HashSet<ObjectAndMember> { objectAndMember });
				}
			}

			public IEnumerable<ObjectAndMember> GetObjectsFor(string indexOrConstraintName)
			{
				if (!_dictionary.ContainsKey(indexOrConstraintName))
					return Enumerable.Empty<ObjectAndMember>();
				return _dictionary[indexOrConstraintName];
			}
		}

		public event ValidationFailedEvent ValidationFailed
		{
			add { _validationMappings.ValidationFailed += value; }
			remove { _validationMappings.ValidationFailed -= value; }
		}

		internal void RegisterValidationIssueHandler(object obj, PropertyInfo member, IValidationIssueHandler validationIssueHandler)
		{
			_validationMappings.RegisterValidationIssueHandler(obj, member, validationIssueHandler);
		}

		internal IEnumerable<ValidationIssueHandlerMapping> ValidationIssueHandlerMappings
		{
			get { return _validationMappings.ValidationIssueHandlerMappings; }
		}
	}

	public class Using
	{
		/// <summary>
		/// The flag is kept in logical CallContext data, so it flows with the logical call context
		/// into calls made from it.
		/// </summary>
		private const string NewUiKey = "{77B45935-B52A-47BD-9A68-7EB73FA7819D}";

		public static bool NewUi
		{
			get
			{
				// An unset slot reads as false.
				return (bool?)CallContext.LogicalGetData(NewUiKey) ?? false;
			}
			set
			{
				CallContext.LogicalSetData(NewUiKey, value);
			}
		}

		public static bool NewValidation
		{
			// Always the same value as NewUi. GetValidationExceptionAndClear reads it to pick a
			// store.
			get { return NewUi; }
		}
	}
}
