namespace GaldaTix.MapMarket {
    using System.Drawing;

    /// <summary>
    /// Delivery order of one route sheet. Once any item is numbered, the route starts and ends at
    /// the source warehouse (points under the keys -1 and int.MaxValue, which UpdateSequence
    /// skips); those points go into the lines only, not into the drawn numbered points.
    /// </summary>
    internal sealed class РазвозSequenceOperations : SequenceOperations<РазвозSequenceData> {
        private Point точкаГлавногоСклада;

        public РазвозSequenceOperations(Point точкаГлавногоСклада, SequenceModeForm form, РазвозSequenceData[] sequenceData)
            : base(form, sequenceData) {
            this.точкаГлавногоСклада = точкаГлавногоСклада;
            this.RefreshAll();
        }

        /// <summary>
        /// The source warehouse in map image pixels; setting it rebuilds points and lines.
        /// </summary>
        public Point ТочкаГлавногоСклада {
            get { return this.точкаГлавногоСклада; }
            set {
                this.точкаГлавногоСклада = value;
                this.RefreshPointAndLines();
            }
        }

        protected override void RefreshPoint() {
            base.RefreshPoint();
            if (this.sortedPoints.Count != 0) {
                this.sortedPoints[-1] = new РазвозSequencePoint(this.точкаГлавногоСклада);
                this.sortedPoints[int.MaxValue] = new РазвозSequencePoint(this.точкаГлавногоСклада);
            }
        }
    }
}
