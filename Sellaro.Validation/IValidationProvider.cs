using System;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;

namespace Sellaro.Validation
{
	/// <summary>
	/// Receives all issues gathered by the provider when validation fails.
	/// </summary>
	public delegate void ValidationFailedEvent(System.Collections.Generic.IEnumerable<ValidationIssue> validationIssues);

	/// <summary>
	/// Gathers issues for objects and members and throws them together via ThrowIfInvalid.
	/// </summary>
	public interface IValidationProvider
	{
		void ValidateDeletion(object deletedObject);

		void ValidateDeletion(System.Collections.Generic.IEnumerable<object> deletedObjects);

		/// <summary>
		/// Returns whether the object passed validation; ValidateMany does the same across a
		/// collection.
		/// </summary>
		bool Validate(object obj);
		bool ValidateMany(System.Collections.IEnumerable obj);

		/// <summary>
		/// Adds an issue to the bound ValidationProvider instance for the specified object.
		/// </summary>
		/// <param name="obj">The object about which the issue was raised.</param>
		/// <param name="result">The ValidationResult which can provide the message and identify any fields which are implicated.</param>
		void AddIssue(object obj, ValidationResult result);

		/// <summary>
		/// Throws a ValidationException containing all issues discovered up to the point of calling.
		/// </summary>
		void ThrowIfInvalid();

		/// <summary>
		/// Adds an issue to the bound ValidationProvider instance for the specified object.
		/// </summary>
		/// <param name="obj">The object about which the issue was raised.</param>
		/// <param name="message">The message that should be shown to the end user.</param>
		void AddIssue(object obj, string message);

		/// <summary>
		/// Adds an issue to the bound ValidationProvider instance for the specified object.
		/// </summary>
		/// <typeparam name="T">The type of the object about which the issue was raised.</typeparam>
		/// <typeparam name="TProp">The type of the member about which the issue was raised.</typeparam>
		/// <param name="obj">The object about which the issue was raised.</param>
		/// <param name="memberAccessExpression">The member on <c>obj</c> about which the issue was raised.</param>
		/// <param name="message">The message that should be shown to the end user.</param>
		void AddIssue<T, TProp>(T obj, Expression<Func<T, TProp>> memberAccessExpression, string message);

		/// <summary>
		/// Adds an issue to the bound ValidationProvider instance for the generic issue bucket which might or might not refer to an object.
		/// </summary>
		/// <param name="message">The message that should be shown to the end user.</param>
		void AddIssue(string message);

		/// <summary>
		/// Adds an issue to the bound ValidationProvider instance for the specified object.
		/// </summary>
		/// <param name="obj">The object about which the issue was raised.</param>
		/// <param name="validationResult">The validation result to report.</param>
		void AddPreValidationIssue(object obj, ValidationResult validationResult);

		/// <summary>
		/// Adds an issue to the bound ValidationProvider instance for the specified object.
		/// </summary>
		/// <typeparam name="T">The type of the object about which the issue was raised.</typeparam>
		/// <typeparam name="TProp">The type of the member about which the issue was raised.</typeparam>
		/// <param name="obj">The object about which the issue was raised.</param>
		/// <param name="memberAccessExpression">The member on <c>obj</c> about which the issue was raised.</param>
		/// <param name="message">The message that should be shown to the end user.</param>
		void AddPreValidationIssue<T, TProp>(T obj, Expression<Func<T, TProp>> memberAccessExpression, string message);

		/// <summary>
		/// Records a constraint failure under its index or constraint name, pairing with
		/// DatabaseConstraintAttribute on properties.
		/// </summary>
		void DatabaseConstraintViolated(string indexOrConstraintName, string messageForEndUser);

		/// <summary>
		/// Raises the ValidationFailed event with the issues in the ValidationException that occured.
		/// </summary>
		/// <param name="validationException">The exception that was thrown during validation.</param>
		void RaiseValidationEvents(ValidationException validationException);

		/// <summary>
		/// Raised through RaiseValidationEvents with the issues of a ValidationException.
		/// </summary>
		event ValidationFailedEvent ValidationFailed;
	}
}
