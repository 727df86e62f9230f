/*
 * Lets a TypeDescriptor-based caller turn a string into Money through Money.Parse, while other
 * source types fall back to TypeConverter's own handling.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace BelvoTia.Common.Data
{
    /// <summary>
    /// Converts Money from text with Money.Parse; to text, TypeConverter's ToString serves.
    /// </summary>
    public class MoneyConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            var text = value as string;
            // Any non-string value, null included, goes to the base, which throws
            // NotSupportedException for types it cannot convert.
            return text != null ? Money.Parse(text) : base.ConvertFrom(context, culture, value);
        }
    }
}
