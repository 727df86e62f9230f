/*
 * Style codes for TextElement.FontStyle; BoldItalic, 3, equals Bold | Italic (1 | 2).
 */
namespace Sellaro.Documents
{
	public class FontStyle
	{
		public const int Plain = 0;
		public const int Bold = 1;
		public const int Italic = 2;
		public const int BoldItalic = 3;
	}
}
