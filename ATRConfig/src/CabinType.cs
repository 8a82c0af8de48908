/*
 * Four cabin styles backed by int, from Standard as 0 to EleganceGreen as 3.
 */
namespace ATRConfig
{
    public enum CabinType : int
    {
        Standard,
        EleganceBlue,
        EleganceRed,
        EleganceGreen,
    }
}
