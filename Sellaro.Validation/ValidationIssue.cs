/*
 * Pairs a DataAnnotations ValidationResult with the object it concerns and an optional database
 * index or constraint name, and exposes the result's message and member names directly. Instances
 * have value equality over all three fields, so they can be compared, deduplicated or used as hash
 * keys.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Sellaro.Validation
{
	public class ValidationIssue: IEquatable<ValidationIssue>
	{
		private readonly object _object;
		private readonly ValidationResult _validationResult;
		private readonly string _databaseIndexOrConstraintName;

		/// <summary>
		/// Any argument may be null, but ErrorMessage and MemberNames read through the result, so
		/// they need a non-null one.
		/// </summary>
		public ValidationIssue(object obj, ValidationResult validationResult, string databaseIndexOrConstraintName = null)
		{
			_object = obj;
			_validationResult = validationResult;
			_databaseIndexOrConstraintName = databaseIndexOrConstraintName;
		}

		public ValidationIssue(object obj, string message, string databaseIndexOrConstraintName = null)
				: this(obj, new ValidationResult(message), databaseIndexOrConstraintName)
		{
		}

		/// <summary>
		/// Builds an issue that is tied to no object.
		/// </summary>
		public ValidationIssue(string message, string databaseIndexOrConstraintName = null)
				: this(null, new ValidationResult(message), databaseIndexOrConstraintName)
		{
		}

		public ValidationIssue(ValidationResult validationResult)
				: this(null, validationResult)
		{
		}

		public object Object
		{
			get { return _object; }
		}

		public ValidationResult ValidationResult
		{
			get { return _validationResult; }
		}

		public string DatabaseIndexOrConstraintName
		{
			get { return _databaseIndexOrConstraintName; }
		}

		public string ErrorMessage
		{
			get { return _validationResult.ErrorMessage; }
		}

		public IEnumerable<string> MemberNames
		{
			get { return _validationResult.MemberNames; }
		}

		public bool Equals(ValidationIssue other)
		{
			if (ReferenceEquals(other, null)) return false;
			if (ReferenceEquals(this, other)) return true;
			// The static object.Equals treats two null fields as equal, and string.Equals compares
			// names ordinally.
			return Equals(_object, other._object)
					&& Equals(_validationResult, other._validationResult)
					&& string.Equals(_databaseIndexOrConstraintName, other._databaseIndexOrConstraintName);
		}

		public override bool Equals(object obj)
		{
			if (ReferenceEquals(obj, null)) return false;
			if (ReferenceEquals(this, obj)) return true;
			// The exact type check makes an instance of a derived class unequal to a base instance
			// with the same fields.
			if (obj.GetType() != GetType()) return false;
			return Equals((ValidationIssue)obj);
		}

		public override int GetHashCode()
		{
			// The hash uses the same three fields as Equals, and a null field adds 0, so equal
			// issues always hash alike.
			int hashCode = _object != null ? _object.GetHashCode() : 0;
			hashCode = (hashCode*397) ^ (_validationResult != null ? _validationResult.GetHashCode() : 0);
			hashCode = (hashCode*397) ^ (_databaseIndexOrConstraintName != null ? _databaseIndexOrConstraintName.GetHashCode() : 0);
			return hashCode;
		}

		public static bool operator ==(ValidationIssue left, ValidationIssue right)
		{
			// object.Equals returns true when both operands are null and false when only one is.
			return Equals(left, right);
		}

		public static bool operator !=(ValidationIssue left, ValidationIssue right)
		{
			return !Equals(left, right);
		}
	}
}
