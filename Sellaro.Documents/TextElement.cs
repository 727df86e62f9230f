/*
 * Describes a run of text with font name, size, style and text, reported as type Text to visitors;
 * TextTransformEnum lists case options.
 */
using System;

namespace Sellaro.Documents
{
	[Serializable]
	public class TextElement : DocumentElement
	{
		public string FontName { get; set; }
		public decimal FontSize { get; set; }
		/// <summary>
		/// Takes the FontStyle constants, 0 to 3.
		/// </summary>
		public int FontStyle { get; set; }
		public string Text { get; set; }
		public string FglFont { get; set; }
		public override string Type
		{
			get { return "Text";}
		}

		public override void Accept(IDocumentElementVisitor visitor)
		{
			visitor.Visit(this);
		}

		public override T Accept<T>(IDocumentElementQueryVisitor<T> visitor)
		{
			return visitor.Visit(this);
		}
	}

	public enum TextTransformEnum
	{
		None,
        UpperCase,
        LowerCase
	}
}
