/*
 * Enumerates three client data kinds for the map view, valued 0 to 2.
 */
namespace GaldaTix.MapMarket
{
    public enum MapViewClientDataType
    {
        Transport,
        Agent,
        ScheduleAgent
    }
}
