/*
 * Two panel view options backed by int: Standard is 0 and WideView is 1.
 */
namespace ATRConfig
{
    public enum PanelView : int
    {
        Standard,
        WideView,
    }
}
