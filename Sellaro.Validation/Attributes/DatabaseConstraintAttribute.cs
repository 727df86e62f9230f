using System;
using System.ComponentModel;

namespace Sellaro.Validation.Attributes
{
	/// <summary>
	/// An attribute to define a database constraint on a field or property which indexOrConstraint should reside in the database.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property, AllowMultiple = true)]
	public class DatabaseConstraintAttribute : Attribute
	{
		/// <summary>
		/// Allowed multiple times on one property, one instance per index or constraint.
		/// </summary>
		private readonly string _indexOrConstraintName;

		public DatabaseConstraintAttribute([Localizable(false)] String indexOrConstraintName)
		{
			_indexOrConstraintName = indexOrConstraintName;
		}

		public string IndexOrConstraintName
		{
			get { return _indexOrConstraintName; }
		}
	}
}
