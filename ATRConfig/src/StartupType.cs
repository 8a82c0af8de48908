namespace ATRConfig
{
    /// <summary>
    /// ColdAndDark is 0; a missing value loads as Taxi.
    /// </summary>
    public enum StartupType : int
    {
        ColdAndDark,
        Boarding,
        Taxi,
    }
}
