namespace JalleZa.Api
{
    /// <summary>
    /// An item whose cost, environmental cost, CO2, weight and lifecycle phases are computed as
    /// ranges.
    /// </summary>
    public interface IRangeComputable
    {
        RangeValue CostRangeValue { get; set; }
        RangeValue MpgCostRangeValue { get; set; }
        RangeValue Co2EmbodiedRangeValue { get; set; }
        RangeValue Co2SequesteredRangeValue { get; set; }
        RangeValue WeightRangeValue { get; set; }
    }
}
