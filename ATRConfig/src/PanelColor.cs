/*
 * Two panel colour choices backed by int: Brown is 0 and Blue is 1.
 */
namespace ATRConfig
{
    public enum PanelColor : int
    {
        Brown,
        Blue,
    }
}
