/*
 * Describes a barcode placed on a document: the symbology, the encoded data, its size and an
 * optional human-readable label with its own font settings; visitors reach it through the two
 * Accept overloads.
 */
using System;

namespace Sellaro.Documents
{
    [Serializable]
    public class BarcodeElement : DocumentElement
    {
        public BarcodeType BarcodeType { get; set; }
        public string Data { get; set; }

        public string LabelText { get; set; }
        public float Height { get; set; }
        public float Width { get; set; }

        public bool IncludeLabel { get; set; }
        public string LabelFont { get; set; }
        public decimal LabelFontSize { get; set; }
        public string LabelFglFont { get; set; }
        public override string Type
        {
            get
            {
                return "Barcode";
            }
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

    public enum BarcodeType
    {
        /// <summary>
        /// Code39 is flagged as obsolete wherever it is referenced, but it stays a valid member.
        /// </summary>
        [Obsolete("Code39 barcodes are being retired")]
        Code39,
        Code128,
        QrCode
    }
}
