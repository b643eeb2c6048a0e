namespace GaldaTix.MapMarket
{
  /// <summary>
  /// Прокси для свойств карты
  /// </summary>
  public class MapViewClientItemCommonPropertiesProxy
  {
    /// <summary>
    /// Свойства
    /// </summary>
    public MapViewClientItemCommonProperties Properties { get; set; }
  }
}
