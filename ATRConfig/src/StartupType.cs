namespace ATRConfig
{
    /// <summary>
    /// ColdAndDark is 0 and acts as the default when a value is missing.
    /// </summary>
    public enum StartupType : int
    {
        ColdAndDark,
        Boarding,
        Taxi,
    }
}
