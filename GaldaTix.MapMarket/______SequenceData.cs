/*
 * Sequence data for Развоз that keeps the invoice grid rows passed in and reports the smallest
 * sequence value among them.
 */
using System.Collections.Generic;
using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
    internal sealed class РазвозSequenceData : SequenceDataBase
    {
        #region Constructors
        public РазвозSequenceData(MapViewWorkItem item, IEnumerable<Row> nakls)
            : base(item)
        {
            this.nakls = nakls;
            Number = 0;
        }
        #endregion Constructors


        #region Properties
        public IEnumerable<Row> Nakls
        {
            get { return nakls; }
        }
        #endregion Properties


        /// <summary>
        /// Reads WTCol.Sequence from each row, and that cell must hold a boxed int. For example,
        /// rows with 3, 1 and 2 give 1, and an empty row set gives int.MaxValue.
        /// </summary>
        public override int GetMinNumber()
        {
            var min = int.MaxValue;
            foreach (var row in Nakls)
            {
                var i = (int)row[WTCol.Sequence];
                if (i < min)
                {
                    min = i;
                }
            }

            return min;
        }


        #region Privates
        private readonly IEnumerable<Row> nakls;
        #endregion Privates
    }
}
