namespace GaldaTix.MapMarket
{
    /// <summary>
    ///     Описывает возможные режимы выполнения формы
    /// </summary>
    public enum SequenceModeFormType
    {
        /// <summary>
        /// Delivery ordering mode; Посещения orders sales-agent visits.
        /// </summary>
        Развоз,
        Посещения
    };
}
