// Stand-in for the maker's raw-conversion helper library (IksDtmPrivateFunctions.CRawConv), the part that puts
// values into hex text: two hex chars per byte in memory order (a_swap 0), or reversed (a_swap not 0).
using System;
using System.Linq;

namespace IksDtmPrivateFunctions
{
    public partial class CRawConv
    {
        public string ToHex(byte a_value) { return a_value.ToString("X2"); }

        public string ToHex(ushort a_value, int a_swap) { return Hex(BitConverter.GetBytes(a_value), a_swap); }

        public string ToHex(short a_value, int a_swap) { return Hex(BitConverter.GetBytes(a_value), a_swap); }

        public string ToHex(float a_value, int a_swap) { return Hex(BitConverter.GetBytes(a_value), a_swap); }

        private static string Hex(byte[] a_bytes, int a_swap)
        {
            if (a_swap != 0) Array.Reverse(a_bytes);
            return string.Concat(a_bytes.Select(b => b.ToString("X2")));
        }
    }
}
