/*
 * Round-trips a receipt-style Document through JSON and checks which receipt results count as bank
 * authorised. Describer, a query visitor, turns each element back into one string, so the
 * deserialised text, image and barcode contents can be compared in element order.
 */
using System.Linq;
using Sellaro.Documents;
using Sellaro.Serialization;
using Xunit;

namespace Sellaro.Tests
{
    public class DocumentsTests
    {
        private class Describer : IDocumentElementQueryVisitor<string>
        {
            public string Visit(BarcodeElement element) { return element.BarcodeType + " " + element.Data + " label " + element.IncludeLabel; }
            public string Visit(ImageElement element) { return element.Width + "x" + element.Height + " " + element.ImageDataInBase64; }
            public string Visit(TextElement element) { return element.FontName + " " + element.FontSize + " " + element.FontStyle + " " + element.Text; }
        }

        [Fact]
        public void DocumentWithTextImageAndBarcodeSerialisesAndReadsBack()
        {
            var document = new Document { Width = 80, Height = 120.5f, CutAfter = true, RotationMode = RotationMode.Release35 };
            // The text mixes quotes, a backslash and a pound sign, so JSON string escaping is
            // exercised on the way out and on the way back.
            document.Elements.Add(new TextElement { FontName = "Arial", FontSize = 9.5m, FontStyle = FontStyle.BoldItalic, Text = "Total \"£12.50\" \\ paid", Position = new Position(1, 2) });
            document.Elements.Add(new ImageElement { ImageData = new byte[] { 1, 2, 255 }, Width = 3, Height = 1, Position = new Position(0, 10) });
            document.Elements.Add(new BarcodeElement { BarcodeType = BarcodeType.QrCode, Data = "R-42", IncludeLabel = true, Position = new Position(0.5f, 20) });

            // The copy comes only from the JSON text, so every property asserted below had to
            // survive serialisation.
            var copy = (Document)document.SerializeToJson().DeserializeJson(null);

            // Element order and each element's Type survive, and Accept dispatches each element to
            // its own Describer method.
            Assert.Equal(new[] { "Text", "Image", "Barcode" }, copy.Elements.Select(e => e.Type));
            Assert.Equal(new[] { "Arial 9.5 3 Total \"£12.50\" \\ paid", "3x1 AQL/", "QrCode R-42 label True" },
                copy.Elements.Select(e => e.Accept(new Describer())));
            Assert.Equal(new[] { 2f, 10f, 20f }, copy.Elements.Select(e => e.Position.Y));
            // The fractional height and the float Y positions above must come back exactly.
            Assert.Equal(120.5f, copy.Height);
            Assert.True(copy.CutAfter);
            Assert.Equal(RotationMode.Release35, copy.RotationMode);
        }

        [Fact]
        public void OnlyPinOrSignatureVerifiedReceiptsAreBankAuthorised()
        {
            // Only PinVerified and SignatureVerified count as bank authorised; the combined
            // PinAndSignatureVerified result and an unset receipt do not.
            Assert.True(new ReceiptData { DiagnosticMessage = ReceiptDiagnosticEnum.PinVerified }.BankAuthorised());
            Assert.True(new ReceiptData { DiagnosticMessage = ReceiptDiagnosticEnum.SignatureVerified }.BankAuthorised());
            Assert.False(new ReceiptData { DiagnosticMessage = ReceiptDiagnosticEnum.PinAndSignatureVerified }.BankAuthorised());
            Assert.False(new ReceiptData().BankAuthorised());
        }
    }
}
