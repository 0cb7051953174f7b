// Part of the C1 chart object model stand-in (ChartModel.cs): the member the device trend's spectrum view uses.
namespace C1.Win.C1Chart
{
    public partial class AlarmZonesCollection
    {
        public void Clear() { if (Items.Count == 0) return; Items.Clear(); Changed(); }
    }
}
