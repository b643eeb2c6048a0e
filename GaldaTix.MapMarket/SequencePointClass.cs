/*
 * SequencePoint wraps one sequence data object and reads three things through it: its number, its
 * item's MapLocation as the point, and its item's DrawBounds size. РазвозSequencePoint passes null
 * as data and keeps a fixed point instead, which Point returns while Data is null.
 */
using System;
using System.Drawing;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Сервисный класс для сортировки.
    /// </summary>
    class SequencePoint<TSequenceData>
        where TSequenceData : SequenceDataBase
    {
        #region Private Fields
        private readonly TSequenceData data;

        #endregion

        #region Constructor
        public SequencePoint(TSequenceData data)
        {
            this.data = data;
        }
        #endregion

        #region Свойства
        public TSequenceData Data
        {
            get { return data; }
        }

        /// <summary>
        /// Reads through data, so it needs a point that was built with data.
        /// </summary>
        public Int32 Number
        {
            get
            {
                TSequenceData d = data;
                return d.Number;
            }
        }

           /// <summary>
           /// Virtual so that РазвозSequencePoint can supply a point without any data.
           /// </summary>
           public virtual Point Point
        {
                   get
                   {
                       TSequenceData d = data;
                       return d.Item.MapLocation;
                   }
        }

        public Size Size
        {
            get
            {
                return data.Item.DrawBounds.Size;
            }
        }
        #endregion
    }

    sealed class РазвозSequencePoint : SequencePoint<РазвозSequenceData>
    {
        private readonly Point точкаГлавногоСклада;

        /// <summary>
        /// The base receives null, so this point's location comes only from точкаГлавногоСклада.
        /// </summary>
        public РазвозSequencePoint(Point точкаГлавногоСклада)
            :base(null)
        {
            this.точкаГлавногоСклада = точкаГлавногоСклада;
        }

        public override Point Point
        {
            get
            {
                return Data == null ? точкаГлавногоСклада :base.Point;
            }
        }
    }
}
