/*
 * Builds a ValidationResult naming the one property selected by a lambda such as x => x.Name.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;
using System.Reflection;

namespace Sellaro.Validation
{
	/// <summary>
	///     Creates <see cref="ValidationResult" /> objects.
	/// </summary>
	public static class ValidationResultFactory
	{
		public static ValidationResult Create<T, TProp>(T obj,
			Expression<Func<T, TProp>> memberAccessExpression,
			string message)
		{
			// Any other body is taken as a conversion wrapping a member access, as when a
			// value-type property is boxed to object.
			var memberInfo = (memberAccessExpression.Body.NodeType == ExpressionType.MemberAccess
				? (MemberExpression) memberAccessExpression.Body
				: (MemberExpression) ((UnaryExpression) memberAccessExpression.Body).Operand)
				.Member;

			return new ValidationResult(message, new[] {((PropertyInfo) memberInfo).Name});
		}
	}
}
