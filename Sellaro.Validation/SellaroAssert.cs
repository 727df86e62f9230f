/*
 * Throws ArgumentNullException carrying the given name when the argument is null.
 */
using System;

namespace Sellaro.Validation
{
	public static class SellaroAssert
	{
		public static void ArgumentNotNull(object argument, string argumentName)
		{
			if (argument == null)
				throw new ArgumentNullException(argumentName);
		}
	}
}
