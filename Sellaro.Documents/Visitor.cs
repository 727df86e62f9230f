/*
 * Accept calls Visit(this), so the overload for the element's concrete type runs; the query form
 * returns a covariant T.
 */
namespace Sellaro.Documents
{
    public interface IDocumentElementVisitor
    {
        void Visit(ImageElement element);
        void Visit(TextElement element);
        void Visit(BarcodeElement element);
    }

    public interface IDocumentElementQueryVisitor<out T>
    {
        T Visit(BarcodeElement element);
        T Visit(ImageElement element);
        T Visit(TextElement element);
    }
}
