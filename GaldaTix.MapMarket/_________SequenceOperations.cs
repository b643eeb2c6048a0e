/*
 * Binds the sequence operations to ПосещениеSequenceData and loads numbers from the items on
 * construction through RefreshAll.
 */
namespace GaldaTix.MapMarket {
    using GaldaTix.Internal;

    internal sealed class ПосещенияSequenceOperations : SequenceOperations<ПосещениеSequenceData> {
        public ПосещенияSequenceOperations(SequenceModeForm form, ПосещениеSequenceData[] sequenceData)
            : base(form, sequenceData) {
            this.RefreshAll();
        }
    }
}
