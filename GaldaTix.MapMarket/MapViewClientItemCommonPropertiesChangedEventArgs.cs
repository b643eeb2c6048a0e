/*
 * Event data that tells a Changed handler which kind of shared drawing property was replaced, so
 * it can react to that change alone.
 */
namespace GaldaTix.MapMarket
{
  using System;

  public class MapViewClientItemCommonPropertiesChangedEventArgs : EventArgs
  {
    public MapViewClientItemCommonPropertiesChangedEventArgs(
      MapViewClientItemCommonPropertiesChangedEventType eventType )
    {
      this.eventType = eventType;
    }

    public MapViewClientItemCommonPropertiesChangedEventType EventType
    {
      get
      {
        return eventType;
      }
    }

    private readonly MapViewClientItemCommonPropertiesChangedEventType eventType;
  }
}
