/*
 * Printer resolution options, pinned to the explicit numeric values 0, 1 and 2.
 */
namespace BelvoTia.Common.Data
{
    public enum SellaroPrinterDpi
    {
        Dpi200 = 0,
        Dpi300 = 1,
        Dpi600 = 2
    }
}
