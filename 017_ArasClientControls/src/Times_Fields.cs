namespace Aras.Client.Controls
{
    /// <summary>
    /// The time unit of the chart's scale.
    /// </summary>
    public enum Times_Fields
    {
        DAY,
        WEEK,
        MONTH,
        QUARTER,
        YEAR
    }
}
