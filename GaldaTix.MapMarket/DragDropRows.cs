namespace GaldaTix.MapMarket {
    /// <summary>
    /// Represents the information about rows that are draggs in grid
    /// </summary>
    internal struct DragDropRows {
        #region Poles fields

        /// <summary>
        /// Стартовая строка
        /// </summary>
        private readonly int firstRow;

        /// <summary>
        /// Количество перетаскиваемых строк
        /// </summary>
        private readonly int count;

        #endregion

        #region Constructors constructors
        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="DragDropRows"/>.
        /// </summary>
        /// <param name="firstRow">Номер первой строки.</param>
        /// <param name="count">Количество строк.</param>
        public DragDropRows(int firstRow, int count) {
            // Plain value holder; neither value is checked for range or sign.
            this.firstRow = firstRow;
            this.count = count;
        }
        #endregion

        #region Properties properties
        /// <summary>
        /// Gets the first row.
        /// </summary>
        /// <value>The first row.</value>
        public int FirstRow {
            // First dragged row index as given to the constructor.
            get {
                return this.firstRow;
            }
        }

        /// <summary>
        /// Gets the count.
        /// </summary>
        /// <value>The count.</value>
        public int Count {
            // Number of dragged rows, counting from FirstRow; zero is not rejected.
            get {
                return this.count;
            }
        }
        #endregion
    }
}
