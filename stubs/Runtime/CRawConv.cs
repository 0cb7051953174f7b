// Stand-in for the maker's raw-conversion helper library (IksDtmPrivateFunctions.CRawConv): values taken from and
// put into the hex text of device octet strings. The text is the raw memory image, two hex chars per byte, so
// multi-byte values are in the order they lie in memory (little-endian, as BitConverter reads them).
using System;
using System.Linq;

namespace IksDtmPrivateFunctions
{
    public class CRawConv
    {
        /// <summary>Decodes the two hex chars at a_charOffset; False (a_value unchanged) when they are missing or not hex.</summary>
        public bool FromHex(ref byte a_value, string a_src, int a_charOffset)
        {
            byte[] b;
            if (!Bytes(a_src, a_charOffset, 1, out b)) return false;
            a_value = b[0];
            return true;
        }

        /// <summary>Decodes the eight hex chars at a_charOffset as a Single; a_swap 0 takes the bytes as stored, otherwise reversed.</summary>
        public bool FromHex(ref float a_value, string a_src, int a_charOffset, int a_swap)
        {
            byte[] b;
            if (!Bytes(a_src, a_charOffset, 4, out b)) return false;
            if (a_swap != 0) Array.Reverse(b);
            a_value = BitConverter.ToSingle(b, 0);
            return true;
        }

        /// <summary>The four hex chars at a_charOffset as an unsigned 16-bit value (0 when they cannot be read).</summary>
        public int GetIntegerFromUint16(string a_src, int a_charOffset)
        {
            byte[] b;
            return Bytes(a_src, a_charOffset, 2, out b) ? BitConverter.ToUInt16(b, 0) : 0;
        }

        /// <summary>The four hex chars at a_charOffset as a signed 16-bit value (0 when they cannot be read).</summary>
        public int GetIntegerFromInt16(string a_src, int a_charOffset)
        {
            byte[] b;
            return Bytes(a_src, a_charOffset, 2, out b) ? BitConverter.ToInt16(b, 0) : 0;
        }

        /// <summary>The low 16 bits of a_value as an unsigned 16-bit value.</summary>
        public ushort IntToUInt16(int a_value)
        {
            return unchecked((ushort)a_value);
        }

        /// <summary>The unsigned 16-bit value as an Integer (0..65535).</summary>
        public int UInt16ToInt(ushort a_value) { return a_value; }

        public string ToHex(byte a_value) { return a_value.ToString("X2"); }

        /// <summary>Hex text of the value's bytes in memory order (a_swap 0), or reversed (a_swap not 0).</summary>
        public string ToHex(ushort a_value, int a_swap) { return Hex(BitConverter.GetBytes(a_value), a_swap); }

        public string ToHex(short a_value, int a_swap) { return Hex(BitConverter.GetBytes(a_value), a_swap); }

        public string ToHex(float a_value, int a_swap) { return Hex(BitConverter.GetBytes(a_value), a_swap); }

        private static string Hex(byte[] a_bytes, int a_swap)
        {
            if (a_swap != 0) Array.Reverse(a_bytes);
            return string.Concat(a_bytes.Select(b => b.ToString("X2")));
        }

        private static bool Bytes(string a_src, int a_charOffset, int a_count, out byte[] a_bytes)
        {
            a_bytes = new byte[a_count];
            if (a_src == null || a_charOffset < 0 || a_charOffset + 2 * a_count > a_src.Length) return false;
            for (int i = 0; i < 2 * a_count; i++)
                if (!Uri.IsHexDigit(a_src[a_charOffset + i])) return false;
            for (int i = 0; i < a_count; i++)
                a_bytes[i] = Convert.ToByte(a_src.Substring(a_charOffset + 2 * i, 2), 16);
            return true;
        }
    }
}
