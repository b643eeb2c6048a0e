/*
 * Enumerates five common client item properties whose change can be reported, valued 0 to 4.
 */
namespace GaldaTix.MapMarket
{
    public enum MapViewClientItemCommonPropertiesChangedEventType
    {
        ForeColor,
        BackgroundColor,
        SelectedColor,
        WithoutTransportColor,
        Font
    }
}
