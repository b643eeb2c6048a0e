/*
 * Enumeration with a single member, BestQualityDraw, whose value is 0.
 */
namespace GaldaTix.MapMarket
{
    public enum MapViewSettingsChangeType
    {
        BestQualityDraw
    }
}
