namespace ATRConfig
{
    /// <summary>
    /// Standard is 0; a missing value loads as HighRes.
    /// </summary>
    public enum VCGauge : int
    {
        Standard,
        HighRes,
    }
}
