namespace ATRConfig
{
    /// <summary>
    /// Standard is 0, the value read when the key is absent.
    /// </summary>
    public enum VCTexture : int
    {
        Standard,
        HighRes,
    }
}
