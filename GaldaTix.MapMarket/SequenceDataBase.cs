/*
 * Base for sequence data: it wraps one map work item fixed at construction and carries a settable
 * Number.
 */
using System;

using C1.Win.C1FlexGrid;

using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket
{
    [System.Diagnostics.DebuggerDisplay("Number={Number}")]
    abstract class SequenceDataBase
    {
        private readonly MapViewWorkItem item;

        protected SequenceDataBase(MapViewWorkItem item)
        {
            this.item = item;
        }

        #region Свойства
        public MapViewWorkItem Item
        {
            get { return item; }
        }

        public Int32 Number { get; set; }
        #endregion


        /// <summary>
        /// Returns Number by default; a subclass may override it to derive the smallest number from
        /// its own data.
        /// </summary>
        public virtual Int32 GetMinNumber()
        {
            return Number;
        }
    }
}
