/*
 * Six refresh rate steps as int values, rising from Slowest at 0 to Fastest at 5.
 */
namespace ATRConfig
{
    public enum RefreshRate : int
    {
        Slowest,
        Slower,
        Medium,
        Fast,
        Faster,
        Fastest,
    }
}
