using System;
using System.Linq;

namespace BelvoTia.Common.Data
{
    /// <summary>
    /// Describes the properties of a printer as they relate to Sellaro.
    /// Used to determine some important printer characteristics for correct Sellaro printing.
    /// </summary>
    [Serializable]
    public class SellaroPrinter
    {
        /// <summary>
        /// Get or set the resolution (dots-per-inch) of the printer.
        /// </summary>
        public SellaroPrinterDpi FglDpi { get; set; }

        /// <summary>
        /// Get or set the name of the operating system printer.
        /// </summary>
        public string OsPrinterName { get; set; }

        /// <summary>
        /// Get or set whether we should print the printer in reverse (i.e. starting at the bottom end of the paper)
        /// by default.
        /// This would be necessary (for instance) for a CITIZEN printer which will slowly feed-off a single
        /// receipt if you print using it in the normal direction.
        /// Printing in reverse doesn't reverse the grid of coordinates to print an FGL image, but
        /// merely translates the image down the page to the specified TranslateY value (which is then taken from
        /// the opposite end of the paper).
        /// This means that, to make things easier, you only need to set a positive TranslatY value in order
        /// to have reversed printing, and it will just work (if the printer supports it).
        /// </summary>
        public bool PrintReversed { get; set; }

        /// <summary>
        /// Get or set whether this printer is able to receive FGL printer data (set this to false to disable printing FGL
        /// output using this printer).
        /// </summary>
        public bool PrintUsingFgl { get; set; }

        /// <summary>
        /// An id which is unique to this printer (will be used when storing options about the printer's properties).
        /// </summary>
        public Guid PrinterId { get; set; }

        /// <summary>
        /// Get or set the name of the printer as you would like it to appear in menus etc.
        /// </summary>
        public string SellaroPrinterName { get; set; }

        /// <summary>
        /// Get or set a horisontal translation value. This is expressed in the printer's native dpi resolution (setting
        /// a value of 200 for a 200 dpi printer will result in a horisontal translation of 1 inch).
        /// </summary>
        public float TranslateX { get; set; }

        /// <summary>
        /// Get or set a vertical translation value. This is expressed in the printer's native dpi resolution (setting a
        /// value of 200 for a 200 dpi printer will result in a vertical translation of 1 inch).
        /// </summary>
        public float TranslateY { get; set; }

        /// <summary>
        /// Pretty print.
        /// </summary>
        public override string ToString()
        {
            // A null name shows as empty text, e.g. " (OS name)".
            return SellaroPrinterName + " (" + OsPrinterName + ")";
        }
    }
}
