/*
 * Base for every placeable element: each subclass reports a fixed Type name and forwards Accept to
 * the matching visitor overload.
 */
using System;


namespace Sellaro.Documents
{
	[Serializable]
	public abstract class DocumentElement 
	{
		public abstract string Type { get; }
		public Position Position { get; set; }

		public short Rotation { get; set; }

		public abstract void Accept(IDocumentElementVisitor visitor);

		public abstract T Accept<T>(IDocumentElementQueryVisitor<T> visitor);
	}
}
