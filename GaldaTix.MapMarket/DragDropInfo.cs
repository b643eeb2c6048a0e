/*
 * Immutable pair of a drag's source object and its data, both fixed by the constructor and only
 * read afterwards.
 */
namespace GaldaTix.MapMarket {
    internal struct DragDropInfo {
        private readonly object source;
        private readonly object data;

        public DragDropInfo(object source, object data) {
            this.source = source;
            this.data = data;
        }

        public object Source {
            get { return this.source; }
        }

        public object Data {
            get { return this.data; }
        }
    }
}
