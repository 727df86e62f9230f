/*
 * Describes a raw image placed on a document, with integer size, and exposes its bytes as Base64
 * text; ImageType lists numeric format codes.
 */
using System;

namespace Sellaro.Documents
{
	[Serializable]
	public class ImageElement : DocumentElement
	{
		public byte[] ImageData { get; set; }

		public int Height { get; set; }
		public int Width { get; set; }
		public override string Type
		{
			get { return "Image"; }
		}

		public override void Accept(IDocumentElementVisitor visitor)
		{
			visitor.Visit(this);
		}

		public override T Accept<T>(IDocumentElementQueryVisitor<T> visitor)
		{
			return visitor.Visit(this);
		}

        /// <summary>
        /// Encodes on every read; Convert.ToBase64String throws ArgumentNullException if ImageData
        /// is null.
        /// </summary>
        public string ImageDataInBase64
        {
            get { return Convert.ToBase64String(ImageData); }
        }
	}

	public class ImageType
	{
		public const int Gif = 0;
		public const int Jpeg = 1;
		public const int Png = 2;
	}
}
