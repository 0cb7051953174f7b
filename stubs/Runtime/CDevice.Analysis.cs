// Part of the FF device stand-in (CDevice.cs): the analysis record the device hands out through its
// ANALYSIS_START_UPDATE block. Each record is made afresh from a few of the device's items: ANALYSIS_TANK_HEIGHT and
// ANALYSIS_LEVEL (mm), ANALYSIS_MAX_VOLUME (l, linear tank), ANALYSIS_REFLECTION (%), ANALYSIS_LINE_SCALE (mm per
// spectrum line), ANALYSIS_GAIN and ANALYSIS_THRESHOLD (raw); after each record the level moves by ANALYSIS_FILL_RATE mm,
// turning back at 5 % and 95 % of the tank height. Record (1168 bytes, little-endian): size, 0, spectrum offset 144,
// the numerical data from byte 6, the spectrum (512 Int16 amplitudes) from byte 144.
using System;
using System.Globalization;
using System.Linq;

namespace IKS.DTM.Runtime
{
    public partial class CDevice
    {
        public const string ANALYSIS_UPDATE = "ANALYSIS_START_UPDATE";
        private const int RECORD_SIZE = 1168, SPECTRUM_OFFSET = 144, LINES = 512;
        private int m_Records;

        partial void OnPrepare(CBlock a_block)
        {
            if (a_block.Update != ANALYSIS_UPDATE) return;
            double height = Number("ANALYSIS_TANK_HEIGHT"), level = Number("ANALYSIS_LEVEL"), maxVolume = Number("ANALYSIS_MAX_VOLUME");
            double scale = Number("ANALYSIS_LINE_SCALE"), rate = Number("ANALYSIS_FILL_RATE");
            double distance = height - level, volume = maxVolume * level / height;
            int peak = (int)Math.Round(distance / scale), bottom = Math.Min(LINES - 12, (int)Math.Round(height / scale));
            int amplitude = (int)(300 * Number("ANALYSIS_REFLECTION"));

            var r = new byte[RECORD_SIZE];
            Action<int, object> put = (offset, value) =>
            {
                byte[] b = value is float ? BitConverter.GetBytes((float)value) : value is uint ? BitConverter.GetBytes((uint)value)
                         : BitConverter.GetBytes((ushort)(int)value);
                Array.Copy(b, 0, r, offset, b.Length);
            };
            put(0, RECORD_SIZE); put(4, SPECTRUM_OFFSET);
            const int N = 6;                                              // numerical data
            put(N + 0, (float)level); put(N + 4, (float)distance); put(N + 8, (float)Number("ANALYSIS_REFLECTION"));
            put(N + 12, (float)volume); put(N + 16, (float)(maxVolume - volume));
            put(N + 20, (float)(4 + 16 * level / height)); put(N + 24, (float)(100 * level / height));
            put(N + 34, (uint)++m_Records); r[N + 38] = 1;                // time stamp (record count), measurement available
            put(N + 42, (float)distance); put(N + 46, (float)Number("ANALYSIS_REFLECTION"));
            put(N + 52, (int)Number("ANALYSIS_GAIN")); put(N + 54, (int)Number("ANALYSIS_THRESHOLD"));
            put(N + 60, amplitude); put(N + 62, peak); put(N + 64, amplitude); put(N + 66, peak * 100);
            put(N + 104, 10); put(N + 106, Math.Min(LINES - 1, bottom + 10));                  // search window
            put(N + 108, Math.Max(10, peak - 15)); put(N + 110, peak + 15);                     // plausible window
            put(N + 112, bottom - 5); put(N + 114, bottom + 5);                                 // tank bottom area
            put(N + 116, bottom - 10); put(N + 118, Math.Min(LINES - 1, bottom + 10));          // TBF plausible window
            put(N + 128, (float)scale);
            var noise = new Random(m_Records);
            for (int i = 0; i < LINES; i++)
            {
                double a = 600 + noise.Next(400) + 20000 * Math.Exp(-i / 5.0)                   // floor, antenna ringing
                         + amplitude * Math.Exp(-Math.Pow(i - peak, 2) / 8.0)                   // product echo
                         + 2500 * Math.Exp(-Math.Pow(i - bottom, 2) / 4.0);                     // tank bottom echo
                Array.Copy(BitConverter.GetBytes((short)Math.Min(short.MaxValue, a)), 0, r, SPECTRUM_OFFSET + 2 * i, 2);
            }
            a_block.Data = string.Concat(r.Select(b => b.ToString("X2")));

            if (level + rate > 0.95 * height || level + rate < 0.05 * height) Items["ANALYSIS_FILL_RATE"] = Text(rate = -rate);
            Items["ANALYSIS_LEVEL"] = Text(level + rate);
        }

        private double Number(string a_item)
        {
            return double.Parse(Items[a_item], CultureInfo.InvariantCulture);
        }

        private static string Text(double a_value) { return a_value.ToString(CultureInfo.InvariantCulture); }
    }
}
