/*
 * Immutable currency amount that wraps a decimal; arithmetic and comparisons work directly on that
 * value. Formatting, parsing and "tiny value" (smallest unit) conversions read the current
 * thread's culture through MoneyCulture, so their results depend on the culture of the calling
 * thread. TinyValueMultiplier is 10 to the power of the culture's CurrencyDecimalDigits, for
 * example 100 for two digits. FromTinyValue divides by it and TinyValue multiplies by it. The
 * IConvertible members hand the wrapped decimal to Convert.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Threading;
using Sellaro.BelvoTia.ClientLibrary;

namespace BelvoTia.Common.Data
{
    /// <summary>
    /// As a C# struct but immutable.
    /// </summary>
    [Serializable]
    [TypeConverter(typeof(MoneyConverter))]
    public struct Money : IFormattable, IComparable, IConvertible
    {
        /// <summary>
        /// Zero value.
        /// </summary>
        public static readonly Money Zero = (Money) decimal.Zero;

        /// <summary>
        /// The only state; default(Money) holds 0 and so equals Zero.
        /// </summary>
        private readonly decimal _value;

        /// <summary>
        /// Private, so every instance is created through the explicit casts or FromTinyValue.
        /// </summary>
        private Money(decimal value)
        {
            _value = value;
        }

        /// <summary>
        /// Explicitly create a new Money object from a decimal.
        /// </summary>
        public static explicit operator Money(decimal value)
        {
            return new Money(value);
        }

        /// <summary>
        /// Explicitly create a new Money object from an integer.
        /// </summary>
        public static explicit operator Money(int value)
        {
            return new Money(value);
        }

        /// <summary>
        /// Prohibit casting from doubles (use decimal instead).
        /// </summary>
        [Obsolete("Cannot cast double to money - use decimal (e.g. 3.5m not 3.5)", true)]
        public static explicit operator Money(double value)
        {
            // Obsolete with error=true makes direct calls a compile error; the throw covers calls
            // that bypass that check, such as reflection.
            throw new ApplicationException("Cannot cast double to money - use decimal (e.g. 3.5m not 3.5)");
        }

        /// <summary>
        /// Cast money to a decimal.
        /// </summary>
        public static explicit operator decimal(Money money)
        {
            return money._value;
        }

        public static Money operator +(Money a, Money b)
        {
            // Decimal arithmetic throws OverflowException if the result leaves the decimal range.
            return (Money) (a._value + b._value);
        }

        public static Money operator -(Money a, Money b)
        {
            return (Money) (a._value - b._value);
        }

        public static Money operator -(Money a)
        {
            return (Money) (-a._value);
        }

        public static Money operator *(Money a, decimal b)
        {
            // The product is not rounded; call Round or RoundToTinyValue to get currency
            // precision.
            return (Money) (a._value*b);
        }

        public static Money operator *(decimal a, Money b)
        {
            return (Money) (a*b._value);
        }

        public static Money operator /(Money a, int b)
        {
            // A zero divisor throws DivideByZeroException, and no rounding is applied: 10 / 3
            // gives 3.3333333333333333333333333333.
            return (Money) (a._value/b);
        }

        public static bool operator >(Money a, Money b)
        {
            return a._value > b._value;
        }

        public static bool operator <(Money a, Money b)
        {
            return a._value < b._value;
        }

        public static bool operator >=(Money a, Money b)
        {
            return a._value >= b._value;
        }

        public static bool operator <=(Money a, Money b)
        {
            return a._value <= b._value;
        }

        public static bool operator ==(Money a, Money b)
        {
            // Decimal equality ignores scale, so 1.0 and 1.00 are equal.
            return a._value == b._value;
        }

        public static bool operator !=(Money a, Money b)
        {
            return a._value != b._value;
        }

        public static string CurrencyDecimalSeparator
        {
            get { return MoneyCulture.NumberFormat.CurrencyDecimalSeparator; }
        }

        public static int CurrencyDecimalDigits
        {
            get { return MoneyCulture.NumberFormat.CurrencyDecimalDigits; }
        }

        public static string CurrencySymbol
        {
            get { return MoneyCulture.NumberFormat.CurrencySymbol; }
        }

        /// <summary>
        /// Indicates whether the currency symbol appears on the left or right of the value.
        /// </summary>
        public static bool CurrencySymbolOnLeft
        {
            // Patterns 0 ($n) and 2 ($ n) put the symbol first, while 1 (n$) and 3 (n $) put it
            // last, so an even value means left.
            get { return MoneyCulture.NumberFormat.CurrencyPositivePattern%2 == 0; }
        }

        public static CultureInfo MoneyCulture
        {
            get
            {
                // Every culture-dependent member goes through here, so threads with different
                // cultures can format and parse the same value differently.
                return Thread.CurrentThread.CurrentCulture;
            }
        }

        public static string PenceSymbol
        {
            get { return Resources.PenceSymbol; }
        }

        /// <summary>
        /// Indicates how much to multiply money by to get the value it would be in its smallest units
        /// (i.e. .01 * 100 = 1 etc.)
        /// </summary>
        public decimal TinyValue
        {
            // With two currency digits, 1.23 gives 123.00.
            get { return _value*TinyValueMultiplier; }
        }

        private static string NumberDecimalSeparator
        {
            get { return MoneyCulture.NumberFormat.NumberDecimalSeparator; }
        }


        /// <summary>
        /// Indicates how much to multiply money by to get its value in its smallest units.
        /// </summary>
        public static int TinyValueMultiplier
        {
            // Math.Pow works in double and Convert.ToInt32 rounds the result; 2 digits give 100, 3
            // give 1000, 0 give 1.
            get { return Convert.ToInt32(Math.Pow(10, MoneyCulture.NumberFormat.CurrencyDecimalDigits)); }
        }


        public static Money Abs(Money a)
        {
            return (Money) Math.Abs((decimal) a);
        }


        public override bool Equals(object obj)
        {
            // Any object that is not a boxed Money, including null, gives false.
            return obj is Money && ((Money) obj)._value == _value;
        }

        public static Money FromTinyValue(decimal tinyValue)
        {
            // With multiplier 100, a tiny value of 250 gives 2.5.
            return (Money) (tinyValue/TinyValueMultiplier);
        }

        public override int GetHashCode()
        {
            // Decimal hashing matches decimal equality, so 1.0 and 1.00 hash alike, consistent
            // with Equals.
            return _value.GetHashCode();
        }

        public static Money Max(Money a, Money b)
        {
            return (Money) Math.Max((decimal) a, (decimal) b);
        }

        public static Money Min(Money a, Money b)
        {
            return (Money) Math.Min((decimal) a, (decimal) b);
        }

        public static Money FromTinyValue(int val)
        {
            // With two digits, 1 gives 0.01; MinimumPositiveValue relies on this.
            return new Money(((decimal) val)/TinyValueMultiplier);
        }

        public static Money FromTinyValue(long val)
        {
            return new Money(((decimal) val)/TinyValueMultiplier);
        }

        public static Money Parse(string s)
        {
            // The currency symbol is removed before parsing. Bad input throws FormatException from
            // decimal.Parse, and null input throws NullReferenceException at Replace.
            s = s.Replace(CurrencySymbol, "").Trim();
            return (Money) decimal.Parse(s, NumberStyles.Currency);
        }

        public static Money ParseTinyValueString(string s)
        {
            // decimal.Parse with the default style expects the number decimal separator, so the
            // currency separator is mapped to it first. With two digits, "150" gives 1.50.
            s = s.Replace(PenceSymbol, "").Replace(CurrencyDecimalSeparator, NumberDecimalSeparator).Trim();
            return (Money) (decimal.Parse(s)/TinyValueMultiplier);
        }

        public static Money Round(Money money, int decimals)
        {
            // AwayFromZero turns 2.345 into 2.35 and -2.345 into -2.35, where banker's rounding
            // would give 2.34.
            return (Money) decimal.Round((decimal) money, decimals, MidpointRounding.AwayFromZero);
        }

        public static Money RoundToTinyValue(Money money)
        {
            // Rounds to the culture's smallest currency unit, for example to 2 places for a
            // two-digit currency.
            return Round(money, MoneyCulture.NumberFormat.CurrencyDecimalDigits);
        }

        public TypeCode GetTypeCode()
        {
            // Reporting Decimal lets Convert and other IConvertible consumers treat this value as
            // a decimal.
            return TypeCode.Decimal;
        }

        public bool ToBoolean(IFormatProvider provider)
        {
            // Each conversion below hands the decimal to Convert. Integral targets round to the
            // nearest value with ties to even and throw OverflowException when out of range;
            // ToChar and ToDateTime throw InvalidCastException.
            return Convert.ToBoolean(_value, provider);
        }

        public char ToChar(IFormatProvider provider)
        {
            return Convert.ToChar(_value, provider);
        }

        public sbyte ToSByte(IFormatProvider provider)
        {
            return Convert.ToSByte(_value, provider);
        }

        public byte ToByte(IFormatProvider provider)
        {
            return Convert.ToByte(_value, provider);
        }

        public short ToInt16(IFormatProvider provider)
        {
            return Convert.ToInt16(_value, provider);
        }

        public ushort ToUInt16(IFormatProvider provider)
        {
            return Convert.ToUInt16(_value, provider);
        }

        public int ToInt32(IFormatProvider provider)
        {
            return Convert.ToInt32(_value, provider);
        }

        public uint ToUInt32(IFormatProvider provider)
        {
            return Convert.ToUInt32(_value, provider);
        }

        public long ToInt64(IFormatProvider provider)
        {
            return Convert.ToInt64(_value, provider);
        }

        public ulong ToUInt64(IFormatProvider provider)
        {
            return Convert.ToUInt64(_value, provider);
        }

        public float ToSingle(IFormatProvider provider)
        {
            return Convert.ToSingle(_value, provider);
        }

        public double ToDouble(IFormatProvider provider)
        {
            return Convert.ToDouble(_value, provider);
        }

        public decimal ToDecimal(IFormatProvider provider)
        {
            // Returns the value directly; the provider is not used.
            return _value;
        }

        public DateTime ToDateTime(IFormatProvider provider)
        {
            return Convert.ToDateTime(_value, provider);
        }

        public string ToString(IFormatProvider formatProvider)
        {
            // With no format string, decimal uses general formatting, so the result carries no
            // currency symbol.
            return _value.ToString(formatProvider);
        }

        public object ToType(Type conversionType, IFormatProvider provider)
        {
            return Convert.ChangeType(_value, conversionType, provider);
        }

        /// <summary>
        /// Convert to display string.
        /// </summary>
        public override string ToString()
        {
            //Use the default current thread culture formatting (e.g. £nn.nn).
            return ((IFormattable) this).ToString(null, null);
        }

        public static Money MinimumPositiveValue
        {
            // One smallest unit, for example 0.01 with two currency digits.
            get { return FromTinyValue(1); }
        }

        public string ToString(string format)
        {
            return ((IFormattable) this).ToString(format, null);
        }

        public string ToString(string format, IFormatProvider formatProvider)
        {
            // A null format gives general formatting and a null provider uses the current culture.
            return _value.ToString(format, formatProvider);
        }

        /// <summary>
        /// Converts the numeric value of this instance to its equivalent string representation with a currency symbol.
        /// </summary>
        public string ToStringWithCurrencySymbol()
        {
            // "C" applies the current culture's symbol, pattern and digits, rounding to
            // CurrencyDecimalDigits.
            return _value.ToString("C");
        }

        /// <summary>
        /// Converts the numeric value of this instance to its equivalent string representation with
        /// no currency symbol but with the currency's number of digits after the decimal.
        /// </summary>
        public string ToStringWithoutCurrencySymbol()
        {
            //Format with the specified decimal digits and decimal symbol but no currency symbol.
            string format = "0." + new string('0', MoneyCulture.NumberFormat.CurrencyDecimalDigits);
            // With two digits the format is "0.00", so 3.5 becomes "3.50"; the "." in a format
            // means the number separator, so Replace swaps in the currency separator where the two
            // differ.
            return ToString(format).Replace(NumberDecimalSeparator, CurrencyDecimalSeparator);
        }

        /// <summary>
        /// Convert to string displaying as a whole number of pence value (e.g. 99 Pence rather than £0.99).
        /// </summary>
        public string ToTinyValueString()
        {
            // 0.99 with two digits gives 99.00, which is formatted and then followed by the pence
            // symbol.
            decimal penceValue = _value*TinyValueMultiplier;
            //If money > 99.95 then %.2f will result in the whole number message.
            // e.g. 100 Pence rather than 100.00 Pence.
            return string.Format("{0:00.00} {1}", penceValue, PenceSymbol).Replace(NumberDecimalSeparator + "00", "");
        }

        public string ToCompactString()
        {
            // Thresholds are checked largest first: 2,500,000 gives 2.5 formatted with one
            // currency decimal plus "M", and 1,500 gives the "K" form. Negative values never take
            // either branch.
            if (_value >= 1000000)
            {
                decimal millions = _value/1000000;
                return string.Format("{0:C1}M", millions);
            }
            if (_value >= 1000)
            {
                decimal thousands = _value/1000;
                return string.Format("{0:C1}K", thousands);
            }

            // Amounts below 1000 use the plain currency format.
            return string.Format("{0:C}", _value);
        }

        public static bool TryParse(string s, out Money value)
        {
            s = s.Replace(CurrencySymbol, "").Trim();
            decimal val;
            // On failure val is 0, so value is set to Zero and false is returned.
            bool result = decimal.TryParse(s, NumberStyles.Currency, Thread.CurrentThread.CurrentCulture, out val);
            value = (Money) val;
            return result;
        }

        public static bool TryTinyValueParse(string s, out Money value)
        {
            // On failure val is 0, so value becomes Zero and false is returned.
            s = s.Replace(PenceSymbol, "").Trim();
            decimal val;
            bool result = decimal.TryParse(s, out val);
            // The cast binds to val first, so this uses the Money / int operator: "250" with
            // multiplier 100 gives 2.5.
            value = (Money) val/TinyValueMultiplier;
            return result;
        }

        int IComparable.CompareTo(object obj)
        {
            // A non-Money argument throws InvalidCastException and null throws
            // NullReferenceException at the unboxing.
            return _value.CompareTo(((Money) obj)._value);
        }
    }
}
