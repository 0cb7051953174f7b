// Stand-in for the object model of the ComponentOne 2D chart (C1.Win.C1Chart): groups, series, data arrays,
// axes, alarm zones, labels, header, styles. Only the members the screens use; the drawing is in C1Chart.cs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace C1.Win.C1Chart
{
    /// <summary>
    /// A model of the chart's parts in which each property setter goes through Set, which ignores a
    /// value equal to the current one and otherwise calls Changed, so the owning C1Chart gets
    /// ModelChanged once per real change. The owner is handed down when a part is built, so nested
    /// parts such as a series' arrays and styles report to the same chart. Reads of computed
    /// values, such as Axis.Min and Max, Area.Size and the title's bounds, first call the chart's
    /// EnsureLayout and return what its layout stored. ChartGroup's coordinate queries pass the
    /// work to the chart's DataToPixel, PixelToData, StackedY and PlotContains.
    /// </summary>
    public enum SymbolShapeEnum { None, Box, Dot, Tri }
    public enum AlarmZoneShapeEnum { Rectangle }
    public enum BorderStyleEnum { None, Solid }
    public enum AttachMethodEnum { Coordinate, DataIndexY }
    public enum LabelCompassEnum { North, East }
    public enum ChartRegionEnum { Outside, PlotArea }
    public enum CoordinateFocusEnum { PlotArea }
    /// <summary>
    /// Only two chart types exist here; the library's enumeration also has others, such as Pie and
    /// Area.
    /// </summary>
    public enum Chart2DTypeEnum { XYPlot, Bar }

    /// <summary>Base of the model parts: a change redraws the chart that owns the part.</summary>
    public abstract class ChartPart
    {
        internal C1Chart Owner;
        internal void Changed() { Owner?.ModelChanged(); }
        internal void Set<T>(ref T field, T value)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            Changed();
        }
    }

    public class ChartDataArray : ChartPart
    {
        internal readonly List<double> Values = new List<double>();

        public object this[int index]
        {
            get { return Values[index]; }
            set { Values[index] = ToDouble(value); Changed(); }
        }
        public int Length { get { return Values.Count; } }

        public int Add(object value) { Values.Add(ToDouble(value)); Changed(); return Values.Count - 1; }
        public void Clear() { if (Values.Count == 0) return; Values.Clear(); Changed(); }

        /// <summary>Index of the first element equal to the value, or -1.</summary>
        public int IndexOf(object value)
        {
            double v = ToDouble(value);
            for (int i = 0; i < Values.Count; i++) if (Values[i] == v) return i;
            return -1;
        }

        /// <summary>Replaces the data with a copy of the array's elements.</summary>
        public void CopyDataIn(object data)
        {
            Values.Clear();
            if (data is Array a) foreach (object o in a) Values.Add(ToDouble(o));
            Changed();
        }

        /// <summary>Copies the elements into an array of any numeric element type, from the given index on.</summary>
        public void CopyTo(Array target, int index)
        {
            Type t = target.GetType().GetElementType();
            for (int i = 0; i < Values.Count; i++)
                target.SetValue(t == typeof(object) ? Values[i] : Convert.ChangeType(Values[i], t), index + i);
        }

        internal static double ToDouble(object o)
        {
            if (o == null || o is DBNull) return double.NaN;
            return Convert.ToDouble(o);
        }
    }

    public class LineStyle : ChartPart
    {
        private Color m_Color = Color.Black;
        private int m_Thickness = 1;
        public Color Color { get { return m_Color; } set { Set(ref m_Color, value); } }
        public int Thickness { get { return m_Thickness; } set { Set(ref m_Thickness, value); } }
    }

    public class SymbolStyle : ChartPart
    {
        private SymbolShapeEnum m_Shape = SymbolShapeEnum.Dot;
        private Color m_Color = Color.Black, m_OutlineColor = Color.Black;
        public SymbolShapeEnum Shape { get { return m_Shape; } set { Set(ref m_Shape, value); } }
        public Color Color { get { return m_Color; } set { Set(ref m_Color, value); } }
        public Color OutlineColor { get { return m_OutlineColor; } set { Set(ref m_OutlineColor, value); } }
    }

    public class FillStyle : ChartPart
    {
        private Color m_Color1 = Color.Empty;
        /// <summary>Fill of bars; empty means the series' line colour.</summary>
        public Color Color1 { get { return m_Color1; } set { Set(ref m_Color1, value); } }
    }

    public class ChartDataSeries : ChartPart
    {
        private string m_Label = "";
        public ChartDataSeries(C1Chart owner)
        {
            Owner = owner;
            X = new ChartDataArray { Owner = owner };
            Y = new ChartDataArray { Owner = owner };
            LineStyle = new LineStyle { Owner = owner };
            SymbolStyle = new SymbolStyle { Owner = owner };
            FillStyle = new FillStyle { Owner = owner };
        }
        public ChartDataArray X { get; private set; }
        public ChartDataArray Y { get; private set; }
        public LineStyle LineStyle { get; private set; }
        public SymbolStyle SymbolStyle { get; private set; }
        public FillStyle FillStyle { get; private set; }
        public string Label { get { return m_Label; } set { Set(ref m_Label, value); } }

        internal int PointCount { get { return Math.Min(X.Length, Y.Length); } }
    }

    public class ChartDataSeriesCollection : ChartPart
    {
        private static readonly Color[] s_Palette = { Color.DarkBlue, Color.DarkRed, Color.DarkGreen, Color.DarkOrange, Color.Purple };
        internal readonly List<ChartDataSeries> Items = new List<ChartDataSeries>();

        public ChartDataSeries this[int index] { get { return Items[index]; } }
        public int Count { get { return Items.Count; } }

        public ChartDataSeries AddNewSeries()
        {
            var s = new ChartDataSeries(Owner);
            s.LineStyle.Color = s.SymbolStyle.Color = s.SymbolStyle.OutlineColor = s_Palette[Items.Count % s_Palette.Length];
            Items.Add(s);
            Changed();
            return s;
        }
        public void Clear() { Items.Clear(); Changed(); }
    }

    public class ChartData : ChartPart
    {
        public ChartData(C1Chart owner) { Owner = owner; SeriesList = new ChartDataSeriesCollection { Owner = owner }; }
        public ChartDataSeriesCollection SeriesList { get; private set; }
    }

    public class ChartGroup : ChartPart
    {
        private Chart2DTypeEnum m_ChartType = Chart2DTypeEnum.XYPlot;
        private bool m_Stacked, m_ShowOutline = true;
        internal readonly int Index;

        public ChartGroup(C1Chart owner, int index) { Owner = owner; Index = index; ChartData = new ChartData(owner); }
        public ChartData ChartData { get; private set; }
        public Chart2DTypeEnum ChartType { get { return m_ChartType; } set { Set(ref m_ChartType, value); } }
        public bool Stacked { get { return m_Stacked; } set { Set(ref m_Stacked, value); } }
        public bool ShowOutline { get { return m_ShowOutline; } set { Set(ref m_ShowOutline, value); } }

        /// <summary>Pixel position of a data point; True when it lies in the plot area.</summary>
        public bool DataCoordToCoord(double x, double y, ref float px, ref float py)
        {
            PointF p = Owner.DataToPixel(this, x, y);
            px = p.X; py = p.Y;
            return !double.IsNaN(p.X) && !double.IsNaN(p.Y) && Owner.PlotContains(p);
        }

        /// <summary>Data coordinates of a pixel; True when the pixel lies in the plot area.</summary>
        public bool CoordToDataCoord(int px, int py, ref double x, ref double y)
        {
            Owner.PixelToData(this, px, py, out x, out y);
            return Owner.PlotContains(new PointF(px, py));
        }

        /// <summary>The point nearest to the pixel: its series, index and distance in pixels.</summary>
        public bool CoordToDataIndex(int px, int py, CoordinateFocusEnum focus, ref int series, ref int point, ref int distance)
        {
            double best = double.MaxValue;
            for (int s = 0; s < ChartData.SeriesList.Count; s++)
            {
                ChartDataSeries ser = ChartData.SeriesList[s];
                for (int i = 0; i < ser.PointCount; i++)
                {
                    PointF p = Owner.DataToPixel(this, ser.X.Values[i], Owner.StackedY(this, s, i));
                    if (double.IsNaN(p.X) || double.IsNaN(p.Y)) continue;
                    double dx = p.X - px, dy = p.Y - py;
                    double d = Math.Sqrt(dx * dx + dy * dy);
                    if (d < best) { best = d; series = s; point = i; }
                }
            }
            if (best == double.MaxValue) return false;
            distance = (int)Math.Round(best);
            return true;
        }
    }

    public class ChartGroupsCollection : ChartPart
    {
        internal readonly ChartGroup[] Items;
        public ChartGroupsCollection(C1Chart owner)
        {
            Owner = owner;
            Items = new[] { new ChartGroup(owner, 0), new ChartGroup(owner, 1) };
        }
        public ChartGroup this[int index] { get { return Items[index]; } }
        public ChartGroup Group0 { get { return Items[0]; } }
        public ChartGroup Group1 { get { return Items[1]; } }
    }

    public class AxisScrollBar : ChartPart
    {
        private readonly Axis m_Axis;
        private double m_Min, m_Max;
        private bool m_Visible;
        internal AxisScrollBar(Axis axis) { m_Axis = axis; Owner = axis.Owner; }

        /// <summary>The range the axis may be scrolled over.</summary>
        public double Min { get { return m_Min; } set { Set(ref m_Min, value); } }
        public double Max { get { return m_Max; } set { Set(ref m_Max, value); } }
        public bool Visible { get { return m_Visible; } set { Set(ref m_Visible, value); } }

        /// <summary>Shown part of the scroll range: 1 when the axis shows all of it (not zoomed), less when zoomed in.
        /// Setting a different value zooms the axis to that part, from its current minimum.</summary>
        public double Scale
        {
            get
            {
                double range = m_Max - m_Min;
                if (range <= 0) return 1;
                double s = (m_Axis.Max - m_Axis.Min) / range;
                return s >= 0.99999 ? 1 : s;
            }
            set
            {
                double range = m_Max - m_Min;
                if (range <= 0 || value <= 0 || value > 1 || Math.Abs(value - Scale) < 1e-9) return;
                double min = Math.Max(m_Min, Math.Min(m_Axis.Min, m_Max - value * range));
                m_Axis.Min = min;
                m_Axis.Max = min + value * range;
            }
        }
    }

    public class AxisGrid : ChartPart
    {
        private bool m_Visible;
        public bool Visible { get { return m_Visible; } set { Set(ref m_Visible, value); } }
    }

    public class Axis : ChartPart
    {
        private string m_Text = "";
        private double m_Min, m_Max = 1, m_Origin, m_UnitMajor, m_UnitMinor;
        private bool m_AutoMin = true, m_AutoMax = true, m_AutoMajor = true, m_AutoMinor = true, m_AutoOrigin = true;
        private bool m_Visible = true, m_Reversed;
        internal double ShownMin, ShownMax, ShownMajor, ShownMinor;

        internal Axis(C1Chart owner)
        {
            Owner = owner;
            ScrollBar = new AxisScrollBar(this);
            GridMajor = new AxisGrid { Owner = owner };
            GridMinor = new AxisGrid { Owner = owner };
        }

        public string Text { get { return m_Text; } set { Set(ref m_Text, value ?? ""); } }
        /// <summary>Setting Min or Max switches the automatic limit off.</summary>
        public double Min { get { Owner.EnsureLayout(); return ShownMin; } set { m_AutoMin = false; Set(ref m_Min, value); } }
        public double Max { get { Owner.EnsureLayout(); return ShownMax; } set { m_AutoMax = false; Set(ref m_Max, value); } }
        public double Origin { get { return m_Origin; } set { m_AutoOrigin = false; Set(ref m_Origin, value); } }
        public double UnitMajor { get { return m_UnitMajor; } set { m_AutoMajor = false; Set(ref m_UnitMajor, value); } }
        public double UnitMinor { get { return m_UnitMinor; } set { m_AutoMinor = false; Set(ref m_UnitMinor, value); } }
        public bool AutoMin { get { return m_AutoMin; } set { Set(ref m_AutoMin, value); } }
        public bool AutoMax { get { return m_AutoMax; } set { Set(ref m_AutoMax, value); } }
        public bool AutoMajor { get { return m_AutoMajor; } set { Set(ref m_AutoMajor, value); } }
        public bool AutoMinor { get { return m_AutoMinor; } set { Set(ref m_AutoMinor, value); } }
        public bool Visible { get { return m_Visible; } set { Set(ref m_Visible, value); } }
        public bool Reversed { get { return m_Reversed; } set { Set(ref m_Reversed, value); } }
        public AxisScrollBar ScrollBar { get; private set; }
        public AxisGrid GridMajor { get; private set; }
        public AxisGrid GridMinor { get; private set; }

        internal double SetMin { get { return m_Min; } }
        internal double SetMax { get { return m_Max; } }
        internal bool AutoOrigin { get { return m_AutoOrigin; } }
        internal double SetOrigin { get { return m_Origin; } }
        internal double SetMajor { get { return m_UnitMajor; } }
        internal double SetMinor { get { return m_UnitMinor; } }
    }

    public class Border : ChartPart
    {
        private BorderStyleEnum m_BorderStyle = BorderStyleEnum.None;
        private Color m_Color = SystemColors.ControlDark;
        public BorderStyleEnum BorderStyle { get { return m_BorderStyle; } set { Set(ref m_BorderStyle, value); } }
        public Color Color { get { return m_Color; } set { Set(ref m_Color, value); } }
    }

    public class Style : ChartPart
    {
        private Color m_BackColor = Color.Transparent, m_ForeColor = Color.Empty;
        private Font m_Font;
        internal Style(C1Chart owner) { Owner = owner; Border = new Border { Owner = owner }; }
        public Color BackColor { get { return m_BackColor; } set { Set(ref m_BackColor, value); } }
        /// <summary>Empty means the chart's ForeColor.</summary>
        public Color ForeColor { get { return m_ForeColor; } set { Set(ref m_ForeColor, value); } }
        /// <summary>Nothing means the chart's Font.</summary>
        public Font Font { get { return m_Font; } set { Set(ref m_Font, value); } }
        public Border Border { get; private set; }
    }

    public class Margins : ChartPart
    {
        private int m_Left, m_Top, m_Right, m_Bottom;
        public int Left { get { return m_Left; } set { Set(ref m_Left, value); } }
        public int Top { get { return m_Top; } set { Set(ref m_Top, value); } }
        public int Right { get { return m_Right; } set { Set(ref m_Right, value); } }
        public int Bottom { get { return m_Bottom; } set { Set(ref m_Bottom, value); } }
    }

    public class AlarmZone : ChartPart
    {
        private Color m_BackColor = Color.Transparent, m_ForeColor = Color.Black;
        private double m_Lower, m_Upper, m_Near, m_Far;
        private AlarmZoneShapeEnum m_Shape;
        private bool m_PatternVisible, m_Visible;
        private HatchStyle m_PatternStyle = HatchStyle.Percent20;
        public string Name { get; set; }
        public Color BackColor { get { return m_BackColor; } set { Set(ref m_BackColor, value); } }
        public Color ForeColor { get { return m_ForeColor; } set { Set(ref m_ForeColor, value); } }
        /// <summary>Y extents (Lower, Upper) and X extents (Near, Far) in data coordinates.</summary>
        public double LowerExtent { get { return m_Lower; } set { Set(ref m_Lower, value); } }
        public double UpperExtent { get { return m_Upper; } set { Set(ref m_Upper, value); } }
        public double NearExtent { get { return m_Near; } set { Set(ref m_Near, value); } }
        public double FarExtent { get { return m_Far; } set { Set(ref m_Far, value); } }
        public AlarmZoneShapeEnum Shape { get { return m_Shape; } set { Set(ref m_Shape, value); } }
        public bool PatternVisible { get { return m_PatternVisible; } set { Set(ref m_PatternVisible, value); } }
        public HatchStyle PatternStyle { get { return m_PatternStyle; } set { Set(ref m_PatternStyle, value); } }
        public bool Visible { get { return m_Visible; } set { Set(ref m_Visible, value); } }
    }

    public class AlarmZonesCollection : ChartPart
    {
        internal readonly List<AlarmZone> Items = new List<AlarmZone>();
        public AlarmZone this[int index] { get { return Items[index]; } }
        public int Count { get { return Items.Count; } }
        public AlarmZone AddNewZone()
        {
            var z = new AlarmZone { Owner = Owner, Name = "Zone" + Items.Count };
            Items.Add(z);
            Changed();
            return z;
        }

        public void Clear() { if (Items.Count == 0) return; Items.Clear(); Changed(); }
    }

    public class PlotArea : ChartPart
    {
        internal PlotArea(C1Chart owner) { Owner = owner; AlarmZones = new AlarmZonesCollection { Owner = owner }; }
        public AlarmZonesCollection AlarmZones { get; private set; }
    }

    public class Area : ChartPart
    {
        private bool m_Inverted;
        internal Size ShownSize;
        internal Area(C1Chart owner)
        {
            Owner = owner;
            AxisX = new Axis(owner);
            AxisY = new Axis(owner);
            AxisY2 = new Axis(owner);
            PlotArea = new PlotArea(owner);
            Style = new Style(owner);
            Margins = new Margins { Owner = owner };
        }
        public Axis AxisX { get; private set; }
        public Axis AxisY { get; private set; }
        public Axis AxisY2 { get; private set; }
        public PlotArea PlotArea { get; private set; }
        public Style Style { get; private set; }
        public Margins Margins { get; private set; }
        /// <summary>True: X runs vertically and Y horizontally (horizontal bars).</summary>
        public bool Inverted { get { return m_Inverted; } set { Set(ref m_Inverted, value); } }
        /// <summary>Size of the chart area (the control less margins and header), in pixels.</summary>
        public Size Size { get { Owner.EnsureLayout(); return ShownSize; } }
    }

    public class Title : ChartPart
    {
        private string m_Text = "";
        private bool m_Visible;
        internal Rectangle Bounds;
        internal Title(C1Chart owner) { Owner = owner; }
        public string Text { get { return m_Text; } set { Set(ref m_Text, value ?? ""); } }
        public bool Visible { get { return m_Visible; } set { Set(ref m_Visible, value); } }
        public Point Location { get { Owner.EnsureLayout(); return Bounds.Location; } }
        public Size Size { get { Owner.EnsureLayout(); return Bounds.Size; } }
    }

    public class AttachMethodData : ChartPart
    {
        private int m_GroupIndex, m_SeriesIndex, m_PointIndex;
        private double m_X, m_Y;
        public int GroupIndex { get { return m_GroupIndex; } set { Set(ref m_GroupIndex, value); } }
        public int SeriesIndex { get { return m_SeriesIndex; } set { Set(ref m_SeriesIndex, value); } }
        public int PointIndex { get { return m_PointIndex; } set { Set(ref m_PointIndex, value); } }
        public double X { get { return m_X; } set { Set(ref m_X, value); } }
        public double Y { get { return m_Y; } set { Set(ref m_Y, value); } }
    }

    public class Label : ChartPart
    {
        private string m_Text = "";
        private AttachMethodEnum m_AttachMethod;
        private bool m_Visible = true;
        private int m_Offset;
        private LabelCompassEnum m_Compass = LabelCompassEnum.East;
        internal Rectangle Bounds;
        internal Label(C1Chart owner)
        {
            Owner = owner;
            Style = new Style(owner);
            AttachMethodData = new AttachMethodData { Owner = owner };
        }
        public string Text { get { return m_Text; } set { Set(ref m_Text, value ?? ""); } }
        public string TooltipText { get; set; }
        public Style Style { get; private set; }
        public AttachMethodEnum AttachMethod { get { return m_AttachMethod; } set { Set(ref m_AttachMethod, value); } }
        public AttachMethodData AttachMethodData { get; private set; }
        public bool Visible { get { return m_Visible; } set { Set(ref m_Visible, value); } }
        /// <summary>A line from the attach point to the label; no screen draws one.</summary>
        public bool Connected { get; set; }
        /// <summary>Distance in pixels between the attach point and the label.</summary>
        public int Offset { get { return m_Offset; } set { Set(ref m_Offset, value); } }
        /// <summary>Side of the attach point the label sits on.</summary>
        public LabelCompassEnum Compass { get { return m_Compass; } set { Set(ref m_Compass, value); } }
    }

    public class LabelsCollection : ChartPart
    {
        internal readonly List<Label> Items = new List<Label>();
        public Label this[int index] { get { return Items[index]; } }
        public int Count { get { return Items.Count; } }
        public Label AddNewLabel()
        {
            var l = new Label(Owner);
            Items.Add(l);
            Changed();
            return l;
        }
        public void Clear() { if (Items.Count == 0) return; Items.Clear(); Changed(); }
    }

    public class ChartLabels : ChartPart
    {
        internal ChartLabels(C1Chart owner) { Owner = owner; LabelsCollection = new LabelsCollection { Owner = owner }; }
        public LabelsCollection LabelsCollection { get; private set; }
    }

    /// <summary>Tooltips of chart elements (see C1Chart.ShowTooltip).</summary>
    public class ChartToolTip
    {
        public bool Enabled { get; set; }
        public int InitialDelay { get; set; } = 500;
        public int ReshowDelay { get; set; } = 100;
    }

    /// <summary>Mouse interaction: each *Data string is "axes;modifier key;mouse button", e.g. "AxesAll;Control;Right".</summary>
    public class Interaction
    {
        public bool Enabled { get; set; }
        public string RotateData { get; set; } = "AxesAll;None;None";
        public string ScaleData { get; set; } = "AxesAll;Control;Right";
        public string TranslationData { get; set; } = "AxesAll;None;Left";
        public string ZoomData { get; set; } = "AxesAll;None;Right";
    }

    public class ShowTooltipEventArgs : EventArgs
    {
        public ShowTooltipEventArgs(int seriesIndex, int pointIndex, string text)
        { SeriesIndex = seriesIndex; PointIndex = pointIndex; TooltipText = text; }
        public int SeriesIndex { get; private set; }
        public int PointIndex { get; private set; }
        public string TooltipText { get; set; }
    }
    public delegate void ShowTooltipEventHandler(object sender, ShowTooltipEventArgs e);

    /// <summary>The axis limits a pan or zoom by the user is about to set; Cancel keeps the old ones.</summary>
    public class TransformEventArgs : EventArgs
    {
        public TransformEventArgs(double minX, double maxX, double minY, double maxY)
        { MinX = minX; MaxX = maxX; MinY = minY; MaxY = maxY; }
        public double MinX { get; set; }
        public double MaxX { get; set; }
        public double MinY { get; set; }
        public double MaxY { get; set; }
        public bool Cancel { get; set; }
    }
    public delegate void TransformEventHandler(object sender, TransformEventArgs e);
}
