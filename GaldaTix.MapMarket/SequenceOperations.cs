/*
 * Keeps an ordering over a fixed set of map items, where each item's Number is its place in the
 * sequence and 0 means unplaced. Clicks append an item or take back the last one through a history
 * stack. Dragging onto the line between two neighbours inserts the item there, and dragging away
 * from every line removes it. After each change, points are rebuilt from the numbered items and
 * sorted under keys of Number times 10, and lines join each neighbouring pair. Update reports the
 * items that changed, Redraw asks for repainting, and the form hands out the next number.
 */
namespace GaldaTix.MapMarket {
    using System;
    using System.Collections.Generic;
    using System.Drawing;

    using GaldaTix.Internal;

    internal abstract class SequenceOperations<TSequenceData>
        where TSequenceData : SequenceDataBase {
        public event EventHandler<SequenceOperationsUpdateEventArgs<TSequenceData>> Update;
        public event EventHandler Redraw;
        public event EventHandler HighlightLineChanged;
        protected readonly SequenceModeForm form;
        protected readonly TSequenceData[] sequenceData;
        /// <summary>
        /// Looks up an item's data by its map item; when two data entries share an item, the later
        /// one in the array wins.
        /// </summary>
        protected readonly Dictionary<MapViewWorkItem, TSequenceData> sequenceDataMap;
        protected readonly List<SequencePoint<TSequenceData>> points;
        /// <summary>
        /// Numbered points keyed by Number * 10. This leaves room for keys Number * 10 ± 1, so
        /// Insert can slot an item just before or after a neighbour; for numbers 1, 2, 3 the keys
        /// are 10, 20, 30.
        /// </summary>
        protected readonly SortedDictionary<int, SequencePoint<TSequenceData>> sortedPoints;
        protected readonly List<SequenceLine<TSequenceData>> lines;
        /// <summary>
        /// Items in the order they were numbered, with the last one on top; only the top item can
        /// be unnumbered by a click.
        /// </summary>
        protected readonly Stack<TSequenceData> history = new Stack<TSequenceData>();
        protected int currentSequenceNumber;

        protected SequenceOperations(SequenceModeForm form, TSequenceData[] sequenceData) {
            this.form = form;
            this.sequenceData = sequenceData;
            this.points = new List<SequencePoint<TSequenceData>>(this.sequenceData.Length);
            this.sortedPoints = new SortedDictionary<int, SequencePoint<TSequenceData>>();
            this.lines = new List<SequenceLine<TSequenceData>>(this.sequenceData.Length);
            this.sequenceDataMap = new Dictionary<MapViewWorkItem, TSequenceData>(this.sequenceData.Length);
            foreach(TSequenceData dataItem in this.sequenceData) {
                this.sequenceDataMap[dataItem.Item]
                = dataItem;
            }
        }

        public IEnumerable<SequencePoint<TSequenceData>> Points {
            get { return this.points; }
        }

        public IEnumerable<SequenceLine<TSequenceData>> Lines {
            get { return this.lines; }
        }

        public bool ContainItem(MapViewWorkItem item) {
            return this.sequenceDataMap.ContainsKey(item);
        }

        /// <summary>
        /// An unnumbered item gets the form's next number and is pushed onto the history. A
        /// numbered item is unnumbered only when it is at the top of the history; otherwise the
        /// click is ignored. With A numbered 1 and B numbered 2, clicking A does nothing, while
        /// clicking B sets it to 0 and steps the form's counter back.
        /// </summary>
        public void ClickOnItem(MapViewWorkItem item) {
            TSequenceData dataItem;
            if (item == null
                || !this.sequenceDataMap.TryGetValue(item, out dataItem)) {
                return;
            }

            if (dataItem.Number == 0) {
                dataItem.Number = this.form.SequenceNumber;
                this.form.IncSequenceNumber();
                this.history.Push(dataItem);
            }
            else {
                if (this.history.Count != 0) {
                    TSequenceData lastItem = this.history.Peek();
                    if (ReferenceEquals(lastItem.Item, item)) {
                        this.history.Pop();
                        this.form.DecSequenceNumber();
                        dataItem.Number = 0;
                    }
                    else {
                        return;
                    }
                }
                else {
                    return;
                }
            }
            this.RefreshPointAndLines();
            this.RaseUpdateEvent(dataItem);
            this.RaiseRedrawEvent();
        }

        /// <summary>
        /// A drop away from every line unnumbers a numbered dragged item and closes the gap it
        /// leaves. A drop on exactly one line whose ends are both other items inserts the dragged
        /// item there. Drops over two or more lines, or on a line touching the dragged item, change
        /// nothing.
        /// </summary>
        public void Drop(MapViewWorkItem dragItem, Point dropPoint) {
            var lines = this.GetSelectedLines(dragItem, dropPoint);

            TSequenceData dataItem;

            if (lines.Count == 0) {
                if (!this.sequenceDataMap.TryGetValue(dragItem, out dataItem)
                    || dataItem.Number == 0) {
                    return;
                }
                // Only the point is removed here, and UpdateSequence then renumbers the rest from
                // 1: with A 1, B 2, C 3 and B dropped away, A stays 1 and C becomes 2.
                this.sortedPoints.Remove(dataItem.Number * 10);
                dataItem.Number = 0;
                this.RaseUpdateEvent(dataItem);
                this.UpdateSequence();
                return;
            }

            TSequenceData startData;
            TSequenceData endData;

            if (lines.Count != 1
                || (((startData = lines[0].Start.Data) != null && ReferenceEquals(startData.Item, dragItem))
                    || ((endData = lines[0].End.Data) != null && ReferenceEquals(endData.Item, dragItem)))) {
                return;
            }

            // The item goes after the line's start, or before its end when the start has no data.
            if (lines[0].Start.Data != null) {
                this.Insert(dragItem, lines[0].Start.Data.Item, true);
            }
            else {
                this.Insert(dragItem, lines[0].End.Data.Item, false);
            }
        }

        /// <summary>
        /// Moves insertItem to sit just after or just before item, which must already be numbered,
        /// then renumbers everything. With A 1, B 2, C 3 and C inserted after A, C's key moves from
        /// 30 to 11, so the keys run 10, 11, 20 and UpdateSequence makes A 1, C 2, B 3.
        /// </summary>
        public void Insert(MapViewWorkItem insertItem, MapViewWorkItem item, bool after) {
            TSequenceData insertData;
            if (!this.sequenceDataMap.TryGetValue(insertItem, out insertData)) {
                return;
            }

            TSequenceData dataItem;
            if (!this.sequenceDataMap.TryGetValue(item, out dataItem)
                || dataItem.Number == 0) {
                return;
            }

            // An item that already has a number drops its old key, so it is not counted twice.
            if (insertData.Number != 0) {
                this.sortedPoints.Remove(insertData.Number * 10);
            }

            if (after) {
                this.sortedPoints[dataItem.Number * 10 + 1] = new SequencePoint<TSequenceData>(insertData);
            }
            else {
                this.sortedPoints[dataItem.Number * 10 - 1] = new SequencePoint<TSequenceData>(insertData);
            }

            this.UpdateSequence();
        }

        /// <summary>
        /// A line is highlighted when the pointer is closer to it than the dragged item's drawing
        /// width; HighlightLineChanged fires only if at least one line's state flipped.
        /// </summary>
        public void HighlighDragOverLine(MapViewWorkItem dragItem, Point overPoint) {
            bool needChange = false;
            int drawSize = dragItem.DrawSize.Width;
            foreach(SequenceLine<TSequenceData> line in this.Lines) {
                int distance = Distance(line.Start.Point, line.End.Point, overPoint);
                bool mustSelected = distance < drawSize;
                needChange = needChange || (mustSelected != line.Selected);
                line.Selected = mustSelected;
            }

            if (needChange && this.HighlightLineChanged != null) {
                this.HighlightLineChanged(this, EventArgs.Empty);
            }
        }

        public void ResetHighlighLine() {
            foreach(SequenceLine<TSequenceData> line in this.Lines) {
                line.Selected = false;
            }
            // Raised even when no line was selected before.
            this.HighlightLineChanged(this, EventArgs.Empty);
        }

        public void Clear() {
            foreach(TSequenceData dataItem in this.sequenceData) {
                dataItem.Number = 0;
            }
            this.history.Clear();
            this.RefreshPointAndLines();
            this.RaseUpdateEvent(this.sequenceData);
            this.RaiseRedrawEvent();
        }

        protected void RefreshAll() {
            this.RefreshAllData();
            this.RefreshPointAndLines();
        }

        protected void RefreshPointAndLines() {
            this.RefreshPoint();
            this.RefreshLines();
        }

        /// <summary>
        /// Rebuilds both collections from the items' Number values. Two items with the same nonzero
        /// Number make the Add below throw, so numbers must be distinct.
        /// </summary>
        protected virtual void RefreshPoint() {
            this.points.Clear();
            this.sortedPoints.Clear();
            foreach(TSequenceData dataItem in this.sequenceData) {
                if (dataItem.Number != 0) {
                    this.points.Add(new SequencePoint<TSequenceData>(dataItem));
                    this.sortedPoints.Add(dataItem.Number * 10, new SequencePoint<TSequenceData>(dataItem));
                }
            }
        }

        /// <summary>
        /// Joins each point to the next in key order, so n points give n - 1 lines and fewer than
        /// two points give none.
        /// </summary>
        protected virtual void RefreshLines() {
            this.lines.Clear();
            SequencePoint<TSequenceData> prevPoint = null;
            foreach(KeyValuePair<int, SequencePoint<TSequenceData>> kv in this.sortedPoints) {
                if (prevPoint != null) {
                    this.lines.Add(new SequenceLine<TSequenceData>(prevPoint, kv.Value));
                }
                prevPoint = kv.Value;
            }
        }

        /// <summary>
        /// Takes each item's GetMinNumber and, when it is nonzero, raises it past any number
        /// already taken earlier in the array: minima 2, 2, 3 become 2, 3, 4. Items whose
        /// GetMinNumber is 0 keep their current Number. The history is refilled in ascending number
        /// order, leaving the highest on top. The form's next number becomes the largest plus 1, or
        /// 1 when no item has a number.
        /// </summary>
        private void RefreshAllData() {
            var sortedSequence = new SortedDictionary<int, List<TSequenceData>>();
            this.currentSequenceNumber = int.MinValue;
            var usedNumbers = new List<int>();
            foreach(TSequenceData dataItem in this.sequenceData) {
                int number = dataItem.GetMinNumber();
                if (number != 0) {
                    while(usedNumbers.Contains(number)) {
                        number++;
                    }

                    usedNumbers.Add(number);
                    dataItem.Number = number;
                    if (dataItem.Number > this.currentSequenceNumber) {
                        this.currentSequenceNumber = dataItem.Number;
                    }

                    List<TSequenceData> group;
                    if (!sortedSequence.TryGetValue(dataItem.Number, out group)) {
                        group = new List<TSequenceData>();
                        sortedSequence[dataItem.Number] = group;
                    }
                    group.Add(dataItem);
                }
            }

            this.history.Clear();
            foreach (var group in sortedSequence) {
                foreach (var dataItem in group.Value) {
                    this.history.Push(dataItem);
                }
            }
            this.RaseUpdateEvent(this.sequenceData);

            this.currentSequenceNumber = this.currentSequenceNumber == int.MinValue ? 1 : this.currentSequenceNumber + 1;
            this.form.SequenceNumber = this.currentSequenceNumber;
            this.RefreshPointAndLines();
        }

        /// <summary>
        /// Numbers the points 1, 2, 3 and so on in key order, skipping keys -1 and int.MaxValue.
        /// Only items whose number changed are reported, before RefreshAllData does the full
        /// reload.
        /// </summary>
        private void UpdateSequence() {
            int step = 1;
            var updatedItems = new List<TSequenceData>();
            foreach(var value in this.sortedPoints) {
                if (value.Key != -1 && value.Key != int.MaxValue) {
                    if (value.Value.Number != step) {
                        value.Value.Data.Number = step;
                        updatedItems.Add(value.Value.Data);
                    }
                    step++;
                }
            }

            this.RaseUpdateEvent(updatedItems);
            this.RefreshAllData();
            this.RaiseRedrawEvent();
        }

        /// <summary>
        /// Collects every line nearer to the drop point than the item's drawing width; Drop acts
        /// only when exactly one line is found.
        /// </summary>
        private List<SequenceLine<TSequenceData>> GetSelectedLines(MapViewWorkItem item, Point dropPoint) {
            var lines = new List<SequenceLine<TSequenceData>>();
            int drawSize = item.DrawSize.Width;
            foreach(SequenceLine<TSequenceData> line in this.Lines) {
                int distance = Distance(line.Start.Point, line.End.Point, dropPoint);
                if (distance < drawSize) {
                    lines.Add(line);
                }
            }
            return lines;
        }

        #region Math Helpers

        /// <summary>
        /// Distance from center to the segment from start to end: past an end, to that end. For
        /// start (0,0), end (10,0) and center (5,3) the result is 3, for center (13,4) it is 5.
        /// Equal start and end divide by zero.
        /// </summary>
        private static int Distance(Point start, Point end, Point center) {

            int h = end.X - start.X;
            int v = end.Y - start.Y;
            double t = Math.Max(0, Math.Min(1, ((double)(center.X - start.X) * h + (double)(center.Y - start.Y) * v) / (h * h + v * v)));
            // The result is truncated, so a distance of 2.9 counts as 2 in the width tests.
            return (int)Math.Sqrt(Math.Pow(start.X + t * h - center.X, 2) + Math.Pow(start.Y + t * v - center.Y, 2));
        }

        #endregion

        #region Raise Event helpers

        /// <summary>
        /// Wraps a single item so that every Update event carries a sequence of items.
        /// </summary>
        private void RaseUpdateEvent(TSequenceData dataItem) {
            this.RaseUpdateEvent(
                new TSequenceData[] {
                    dataItem
                }
                );
        }

        private void RaseUpdateEvent(IEnumerable<TSequenceData> dataItems) {
            if (this.Update != null) {
                this.Update(this, new SequenceOperationsUpdateEventArgs<TSequenceData>(dataItems));
            }
        }

        private void RaiseRedrawEvent() {
            if (this.Redraw != null) {
                this.Redraw(this, EventArgs.Empty);
            }
        }

        #endregion
    }
}
