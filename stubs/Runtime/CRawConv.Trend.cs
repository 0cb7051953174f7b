// Part of the raw-conversion stand-in (CRawConv.cs): the member the device trend's spectrum view uses.
namespace IksDtmPrivateFunctions
{
    public partial class CRawConv
    {
        /// <summary>The unsigned 16-bit value as an Integer (0..65535).</summary>
        public int UInt16ToInt(ushort a_value) { return a_value; }
    }
}
