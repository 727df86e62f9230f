/*
 * Lets validation error texts be adjusted per attribute type. Both methods are virtual, so a
 * subclass assigned to ValidationProvider.MessageProvider can change the wording.
 */
using System.ComponentModel.DataAnnotations;
using Sellaro.Validation.Attributes;

namespace Sellaro.Validation
{
	public class ValidationMessageProvider
	{
		public virtual void Apply(ValidationAttribute validationAttribute, ValidationResult result, ValidationContext validationContext)
		{
			var uriHostNameAttribute = validationAttribute as UriHostNameAttribute;
			if (uriHostNameAttribute != null)
			{
				// Replaces the attribute's own text and adds " or IP address" only when the
				// attribute allows IPs.
				result.ErrorMessage = "Please enter a valid domain name" + (uriHostNameAttribute.IpAllowed ? " or IP address" : string.Empty);
			}
		}

		public virtual string DatabaseConstraintViolatedDefaultMessage(string indexOrConstraintName)
		{
			// The constraint name is not used, so every constraint gets the same text.
			return "Please enter a unique value";
		}
	}
}
