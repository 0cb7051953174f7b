// Stand-in for the CAnsiCFormatter library: a .NET format provider that reads C printf formats in
// String.Format items, e.g. String.Format(new CAnsiCFormatProvider(), "{0:%5.1lf}", 12.34) gives " 12.3".
// Conversions d i u o x X f F e E g G c s and %%, flags - + space 0 #, width, precision, length modifiers
// (h, l, ll, L) are read and ignored as C's varargs would. Numbers use the C locale (decimal point ".").
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace CAnsiCFormatter.CAnsiCFormatter
{
    public class CAnsiCFormatProvider : IFormatProvider, ICustomFormatter
    {
        private static readonly Regex Spec = new Regex(@"%([-+ 0#]*)(\d*)(?:\.(\d*))?(?:hh|h|ll|l|L)?([diouxXfFeEgGcs%])");
        private static readonly CultureInfo C = CultureInfo.InvariantCulture;

        public object GetFormat(Type a_type)
        {
            return a_type == typeof(ICustomFormatter) ? this : null;
        }

        /// <summary>Replaces each printf conversion in the format by the argument so formatted; other formats as .NET does.</summary>
        public string Format(string a_format, object a_arg, IFormatProvider a_provider)
        {
            if (a_format == null || a_format.IndexOf('%') < 0)
            {
                var f = a_arg as IFormattable;
                return f != null ? f.ToString(a_format, CultureInfo.CurrentCulture) : Convert.ToString(a_arg, CultureInfo.CurrentCulture);
            }
            return Spec.Replace(a_format, m => Conversion(m, a_arg));
        }

        private static string Conversion(Match a_m, object a_arg)
        {
            string flags = a_m.Groups[1].Value;
            char c = a_m.Groups[4].Value[0];
            if (c == '%') return "%";
            int width = a_m.Groups[2].Length > 0 ? int.Parse(a_m.Groups[2].Value, C) : 0;
            int prec = !a_m.Groups[3].Success ? -1 : a_m.Groups[3].Length > 0 ? int.Parse(a_m.Groups[3].Value, C) : 0;
            bool numeric = c != 's' && c != 'c';
            string body;
            switch (c)
            {
                case 's':
                    body = Convert.ToString(a_arg, C) ?? "";
                    if (prec >= 0 && body.Length > prec) body = body.Substring(0, prec);
                    break;
                case 'c':
                    body = a_arg is string ? ((string)a_arg).Substring(0, 1) : ((char)Convert.ToInt32(a_arg, C)).ToString();
                    break;
                case 'd': case 'i':
                    body = Integer(Math.Abs((decimal)Convert.ToInt64(a_arg, C)).ToString(C), prec);
                    return Pad(Sign(Convert.ToInt64(a_arg, C) < 0, flags), body, flags, width, numeric);
                case 'u': case 'o': case 'x': case 'X':
                    long v = Convert.ToInt64(a_arg, C);
                    body = c == 'u' ? ((ulong)v).ToString(C) : c == 'o' ? Convert.ToString(v, 8) : v.ToString(c == 'x' ? "x" : "X", C);
                    body = Integer(body, prec);
                    if (flags.Contains("#") && v != 0 && c != 'u') body = (c == 'o' ? "0" : c == 'x' ? "0x" : "0X") + body;
                    break;
                default:
                    double d = Convert.ToDouble(a_arg, C);
                    return Pad(Sign(d < 0 || (d == 0 && double.IsNegativeInfinity(1 / d)), flags), Real(Math.Abs(d), c, prec < 0 ? 6 : prec, flags), flags, width, numeric);
            }
            return Pad("", body, flags, width, numeric);
        }

        private static string Sign(bool a_negative, string a_flags)
        {
            return a_negative ? "-" : a_flags.Contains("+") ? "+" : a_flags.Contains(" ") ? " " : "";
        }

        /// <summary>At least a_prec digits; precision 0 prints no digit for 0.</summary>
        private static string Integer(string a_digits, int a_prec)
        {
            if (a_prec == 0 && a_digits == "0") return "";
            return a_prec > a_digits.Length ? new string('0', a_prec - a_digits.Length) + a_digits : a_digits;
        }

        private static string Real(double a_v, char a_c, int a_prec, string a_flags)
        {
            if (double.IsNaN(a_v)) return char.IsUpper(a_c) ? "NAN" : "nan";
            if (double.IsInfinity(a_v)) return char.IsUpper(a_c) ? "INF" : "inf";
            bool alt = a_flags.Contains("#");
            switch (char.ToLowerInvariant(a_c))
            {
                case 'f':
                    return a_v.ToString("F" + a_prec, C) + (alt && a_prec == 0 ? "." : "");
                case 'e':
                    return Exponent(a_v, a_prec, alt, a_c == 'E');
                default: // g: %e when the exponent is below -4 or not below the precision, else %f; trailing zeros dropped
                    int p = a_prec == 0 ? 1 : a_prec;
                    int x = a_v == 0 ? 0 : int.Parse(Exponent(a_v, p - 1, false, false).Split('e')[1], C);
                    string s = x < -4 || x >= p ? Exponent(a_v, p - 1, alt, a_c == 'G') : a_v.ToString("F" + (p - 1 - x), C);
                    if (alt) return s;
                    int e = s.IndexOfAny(new[] { 'e', 'E' });
                    string mant = e < 0 ? s : s.Substring(0, e), exp = e < 0 ? "" : s.Substring(e);
                    if (mant.Contains(".")) mant = mant.TrimEnd('0').TrimEnd('.');
                    return mant + exp;
            }
        }

        /// <summary>d.ddde+XX: at least two exponent digits, as C prints them.</summary>
        private static string Exponent(double a_v, int a_prec, bool a_alt, bool a_upper)
        {
            string s = a_v.ToString((a_prec > 0 || a_alt ? "0." + new string('0', a_prec) : "0") + "e+00", C);
            return a_upper ? s.ToUpperInvariant() : s;
        }

        private static string Pad(string a_sign, string a_body, string a_flags, int a_width, bool a_numeric)
        {
            int fill = a_width - a_sign.Length - a_body.Length;
            if (fill <= 0) return a_sign + a_body;
            if (a_flags.Contains("-")) return a_sign + a_body + new string(' ', fill);
            if (a_flags.Contains("0") && a_numeric) return a_sign + new string('0', fill) + a_body;
            return new string(' ', fill) + a_sign + a_body;
        }
    }
}
