/*
 * ПосещениеSequenceData ties a map work item to its schedule rows. GetMinNumber returns the
 * smallest "Новая очередность" value among those rows.
 */
using System;
using System.Collections.Generic;

using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
    internal sealed class ПосещениеSequenceData : SequenceDataBase
    {
        private readonly IEnumerable<Row> scheduleJob;

        public ПосещениеSequenceData(MapViewWorkItem item, IEnumerable<Row> scheduleJob)
            : base(item)
        {
            this.scheduleJob = scheduleJob;
        }

        public IEnumerable<Row> ScheduleJob
        {
            get { return scheduleJob; }
        }

        public override int GetMinNumber()
        {
            // Starting at Int32.MaxValue means an empty row set returns Int32.MaxValue.
            var number = Int32.MaxValue;
            foreach (var row in scheduleJob)
            {
                // The unboxing cast needs each cell to hold a boxed Int32.
                var n = (Int32) row["Новая очередность"];
                if (n < number)
                {
                    number = n;
                }
            }

            return number;
        }
    }
}
