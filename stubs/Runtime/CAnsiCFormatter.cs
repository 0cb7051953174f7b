// Stand-in for the CAnsiCFormatter library: a .NET format provider that reads the C printf format the code uses,
// %<width>.<precision>lf, in String.Format items, e.g. String.Format(new CAnsiCFormatProvider(), "{0:%5.1lf}", 12.34)
// gives " 12.3". Numbers use the C locale (decimal point ".").
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace CAnsiCFormatter.CAnsiCFormatter
{
    public class CAnsiCFormatProvider : IFormatProvider, ICustomFormatter
    {
        private static readonly Regex Spec = new Regex(@"%(\d+)\.(\d+)lf");
        private static readonly CultureInfo C = CultureInfo.InvariantCulture;

        public object GetFormat(Type a_type)
        {
            return a_type == typeof(ICustomFormatter) ? this : null;
        }

        /// <summary>Replaces each %width.precisionlf in the format by the number with precision decimals, right-aligned
        /// in at least width characters.</summary>
        public string Format(string a_format, object a_arg, IFormatProvider a_provider)
        {
            double d = Convert.ToDouble(a_arg, C);
            return Spec.Replace(a_format, m => d.ToString("F" + m.Groups[2].Value, C).PadLeft(int.Parse(m.Groups[1].Value, C)));
        }
    }
}
