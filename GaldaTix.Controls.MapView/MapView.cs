/*
 * Shows a map image in a scrolling panel at a zoom chosen from a per-map table, and draws control
 * points, a selection, tracks and items over it. Painting goes from OnPaint through
 * PrepareCacheBitmaps and Draw: DrawMapImage renders the map into an off-screen GDI bitmap, copies
 * the clip to the screen, and the overlays are then drawn straight onto the Graphics. Scrolling,
 * zooming, resizing and quality changes clear _validCacheBitmap so the next paint renders the map
 * again, while the _beginUpdate counter holds back Redraw and the overlays until the outermost
 * EndUpdate. Client and map pixels are related by zoom and TopLeftOffset: client = map × zoom −
 * offset. The mouse handlers pan with the right button, select with the left button through a
 * selection tool fed map coordinates, toggle items while Ctrl is held, and arm a drag on items.
 * Most public calls need Map set first, and control point selection needs the cursors loaded in
 * OnCreateControl.
 */
namespace GaldaTix.Controls.MapView
{
    #region Using Directives

    using System;
    using System.Windows.Forms;
    using System.Drawing;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Diagnostics;
    using System.IO;
    using System.Reflection;
    using System.ComponentModel.Design;
    using System.Collections.ObjectModel;
    using System.Collections.Generic;
    using PaintDotNet;
    using GaldaTix.Internal;
    using GaldaTix.Internal.Collections;
    using FlatteningPathF = System.Drawing.Drawing2D.GraphicsPath;
    using GaldaTix.Internal.Drawing;

    #endregion Using Directives

    /// <summary>
    /// Представляет элемент управления для отображения картографии.
    /// </summary>
    public sealed class MapView : Panel
    {
        #region Private Fields

        /// <summary>
        /// Upper bound on a zoomed map's width or height. BuildZoomFactors drops any preset other
        /// than 1:1 that would scale the map past it.
        /// </summary>
        private const int MaxImageDimension = 16384;
        /// <summary>
        /// Window message numbers for scroll bar moves, watched in WndProc so a scroll bar move
        /// clears the cached map picture.
        /// </summary>
        private const int WM_HSCROLL = 0x0114;
        private const int WM_VSCROLL = 0x0115;

        /// <summary>
        /// Candidate zoom steps from smallest to largest. ZoomIn and ZoomOut step one index at a
        /// time, so this order is the order of zoom steps. BuildZoomFactors keeps only the ones
        /// that suit the loaded map.
        /// </summary>
        private static readonly ScaleFactor[] PresetScaleFactors =
        {
            new ScaleFactor(3, 20),
            new ScaleFactor(1, 4),
            new ScaleFactor(1, 2),
            new ScaleFactor(3, 4),
            new ScaleFactor(1, 1),
            new ScaleFactor(3, 2),
            new ScaleFactor(2, 1),
            new ScaleFactor(5, 1),
        };

        /// <summary>
        /// Base colour of the selection fill; _selectionBrush applies an alpha of 63 to it.
        /// </summary>
        private static readonly Color _invertMarketColor = Color.FromArgb(63, 35, 63);

        private readonly Pen _penNormalCP = new Pen(Color.Blue);
        private readonly Pen _penSelectedCP = new Pen(Color.Red);
        private readonly SolidBrush _brushNormapCP = new SolidBrush(Color.Blue);
        private readonly SolidBrush _brushSelectedCP = new SolidBrush(Color.Red);
        /// <summary>
        /// Holds the selection shape in map pixel coordinates: the selection tool is given map
        /// coordinates, and DrawSelection scales and offsets the path before filling it.
        /// </summary>
        private readonly Selection _selection = new Selection();
        private readonly SolidBrush _selectionBrush = new SolidBrush(Color.FromArgb(63, _invertMarketColor));
        /// <summary>
        /// Bounds of the selection path just before its last change, recorded by SelectionChanging.
        /// SelectionChanged repaints the union of these and the new bounds. Empty means there is
        /// nothing to merge.
        /// </summary>
        private Rectangle _lastSelectionRect = Rectangle.Empty;
        /// <summary>
        /// Every track added here is hooked to this view by TracksInsertingItem and unhooked again
        /// on removal or clear.
        /// </summary>
        private readonly MapViewTrackCollection _tracks = new MapViewTrackCollection();
        /// <summary>
        /// Client area centred on a left press over a draggable item. Leaving it while the left
        /// button is held raises DragDropDetected. Rectangle.Empty means no drag is armed.
        /// </summary>
        private Rectangle _draggingRect = Rectangle.Empty;
        /// <summary>
        /// All items. Adding or removing items hooks or unhooks their events through
        /// MapItemsCollectionChanged.
        /// </summary>
        private readonly ListWithEvents<MapViewItem> _mapItems = new ListWithEvents<MapViewItem>();
        /// <summary>
        /// Kept equal to the items whose Selected is true, by AddItem, RemoveItem and
        /// MapViewItem_SelectChange. DrawClients paints these last.
        /// </summary>
        private readonly ListWithEvents<MapViewItem> _selectedMapItems = new ListWithEvents<MapViewItem>();
        /// <summary>
        /// Items touched by the current rubber band or Ctrl-click series. It is handed to
        /// SelectionItemsChanging and cleared when a series starts or ends.
        /// </summary>
        private readonly List<MapViewItem> _tmpSelectMapItems = new List<MapViewItem>();
        /// <summary>
        /// Filter values that are shown. An item is drawn, hit-tested or selected only when its
        /// Filter is in this list, so an empty list hides every item.
        /// </summary>
        private readonly List<int> _filters = new List<int>();

        /// <summary>
        /// Index into _scaleFactors of the current table zoom. It is -1 when the zoom is a custom
        /// value outside the table.
        /// </summary>
        private int _scaleIndex;
        /// <summary>
        /// Zoom table built by BuildZoomFactors for the current map. It is null until a map is set,
        /// so the zoom members need a map first.
        /// </summary>
        private ScaleFactor[] _scaleFactors;
        /// <summary>
        /// The custom zoom, used only while _inTableZoomFactor is false.
        /// </summary>
        private ScaleFactor _zoomFactor;
        /// <summary>
        /// True when the zoom is an entry of _scaleFactors. False when the ZoomFactor setter was
        /// given a value that lies between table entries but is not one of them.
        /// </summary>
        private bool _inTableZoomFactor;
        /// <summary>
        /// Index of the 1:1 entry, the fallback for the getter and for FindNearestScaleIndex.
        /// </summary>
        private int _100ScaleIndex;
        private int _minScaleIndex;
        /// <summary>
        /// The minimum and maximum indexes span the whole table: 0 and its length minus one.
        /// </summary>
        private int _maxScaleIndex;

        /// <summary>
        /// In Binding mode the view works on this copy of the map's points. TryBindControlPoints
        /// writes it back to the map.
        /// </summary>
        private ControlPointCollection _bindingCP; // Текущие точки привязки
        private int _selectedCP; // индекс выбранной точки привязки
        /// <summary>
        /// One cursor per control point index, loaded in OnCreateControl. Selecting a point in
        /// Binding mode shows its cursor.
        /// </summary>
        private Cursor[] _cpCursors; // курсоры точек привязки

        private MapViewSelectionMode _selectionMode;
        /// <summary>
        /// Receives mouse positions in map coordinates and builds the shape in _selection. It is
        /// replaced whenever SelectionMode changes.
        /// </summary>
        private SelectionTool _selectionTool;
        private bool _isCanSelect;
        private bool _showTracks;

        /// <summary>
        /// Hit test taken on the left press that armed a drag. Its Item is the one reported by
        /// DragDropDetected.
        /// </summary>
        private MapViewHitTest _dragHitTestResult;

        private bool _isCanDrag;
        private bool _disposed;
        /// <summary>
        /// Last mouse position seen while a button is pressed. Each move pans by the difference
        /// from it.
        /// </summary>
        private Point _prevMouseLocation;
        private bool _isMousePressDown;
        /// <summary>
        /// Set once a right-button drag actually moves. While it is set Draw skips all overlays and
        /// DrawMapImage may use lower stretch quality. OnMouseUp clears it and reports a scroll.
        /// </summary>
        private bool _isMoving;
        private MapViewWorkMode _workMode;
        private MapSource _mapSource;

        private MapViewItem _lastMouseEnterItem;
        /// <summary>
        /// True while the Ctrl key is held. Left presses then toggle single items instead of
        /// starting a rubber band.
        /// </summary>
        private bool _keySelect;
        private bool _showItems;
        private bool _bestQualityDraw;

        /// <summary>
        /// Nesting depth of BeginUpdate calls. While above zero, Redraw does nothing and Draw
        /// paints the map only.
        /// </summary>
        private int _beginUpdate;
        /// <summary>
        /// False when the off-screen bitmap no longer matches the view and must be rendered again
        /// from the map on the next paint.
        /// </summary>
        private bool _validCacheBitmap;
        /// <summary>
        /// Memory DC holding _cacheBitmap. _oldBitmap is the bitmap the DC held when created, and
        /// it must be selected back before _cacheBitmap is released.
        /// </summary>
        private DcHandle _cacheDc;
        private BitmapHandle _cacheBitmap;
        private BitmapHandle _oldBitmap;
        /// <summary>
        /// True while InitializeMap runs, so OnPaint draws nothing during the change of map.
        /// </summary>
        private bool _initializeMap;

        #endregion Private Fields

        #region Public Events

        #region ControlPointChange

        /// <summary>
        /// Each event keeps its own delegate field so the raise helpers can read it directly. The
        /// Synchronized add and remove accessors lock on this instance while combining delegates.
        /// </summary>
        private EventHandler<MapViewControlPointChangeEventArgs> _controlPointChange;

        /// <summary>
        /// Происходит при изменении точки привязки.
        /// </summary>
        public event EventHandler<MapViewControlPointChangeEventArgs> ControlPointChange
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _controlPointChange = (EventHandler<MapViewControlPointChangeEventArgs>)Delegate.Combine(_controlPointChange, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _controlPointChange = (EventHandler<MapViewControlPointChangeEventArgs>)Delegate.Remove(_controlPointChange, value);
            }
        }

        #endregion ControlPointChange

        #region SelectionItemsChanging

        /// <summary>
        /// Raised with _tmpSelectMapItems while a rubber band moves and on each Ctrl-click toggle,
        /// before the selection is treated as final.
        /// </summary>
        private EventHandler<MapViewSelectionItemsChangingEventArgs> _selectionCountChanging;

        /// <summary>
        /// Происходит перед изменением количества выбранных элементов.
        /// </summary>
        public event EventHandler<MapViewSelectionItemsChangingEventArgs> SelectionItemsChanging
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _selectionCountChanging = (EventHandler<MapViewSelectionItemsChangingEventArgs>)Delegate.Combine(_selectionCountChanging, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _selectionCountChanging = (EventHandler<MapViewSelectionItemsChangingEventArgs>)Delegate.Remove(_selectionCountChanging, value);
            }
        }

        #endregion SelectionItemsChanging

        #region SelectionChanged

        /// <summary>
        /// Raised with no item data once a selection gesture ends: on mouse up after a rubber band,
        /// and when Ctrl is released.
        /// </summary>
        private EventHandler<MapViewSelectionItemsChangeEventArgs> _selectionCountChanged;

        /// <summary>
        /// Происходит при изменении количества выбранных элементов.
        /// </summary>
        public event EventHandler<MapViewSelectionItemsChangeEventArgs> SelectionItemsChange
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _selectionCountChanged = (EventHandler<MapViewSelectionItemsChangeEventArgs>)Delegate.Combine(_selectionCountChanged, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _selectionCountChanged = (EventHandler<MapViewSelectionItemsChangeEventArgs>)Delegate.Remove(_selectionCountChanged, value);
            }
        }

        #endregion SelectionChanged

        #region ItemMouseEnter

        /// <summary>
        /// Raised through MouseEnterLeaveMapViewItem when hovering, with no button held, reaches a
        /// new item.
        /// </summary>
        private EventHandler<MapViewItemMouseEnterEventArgs> _itemMouseEnter;

        /// <summary>
        /// Происходит при наведении курсора мыши на элемент.
        /// </summary>
        public event EventHandler<MapViewItemMouseEnterEventArgs> ItemMouseEnter
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _itemMouseEnter = (EventHandler<MapViewItemMouseEnterEventArgs>)Delegate.Combine(_itemMouseEnter, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _itemMouseEnter = (EventHandler<MapViewItemMouseEnterEventArgs>)Delegate.Remove(_itemMouseEnter, value);
            }
        }

        #endregion ItemMouseEnter

        #region ItemMouseLeave

        /// <summary>
        /// Raised through MouseEnterLeaveMapViewItem for the item that was under the cursor when
        /// the cursor leaves it, a button is pressed or the control is left.
        /// </summary>
        private EventHandler<MapViewItemMouseLeaveEventArgs> _itemMouseLeave;

        /// <summary>
        /// Происходит при уборе курсора мыши с элемента.
        /// </summary>
        public event EventHandler<MapViewItemMouseLeaveEventArgs> ItemMouseLeave
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _itemMouseLeave = (EventHandler<MapViewItemMouseLeaveEventArgs>)Delegate.Combine(_itemMouseLeave, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _itemMouseLeave = (EventHandler<MapViewItemMouseLeaveEventArgs>)Delegate.Remove(_itemMouseLeave, value);
            }
        }

        #endregion ItemMouseLeave

        #region DragDropDetected

        /// <summary>
        /// Raised by OnMouseMove once the cursor leaves _draggingRect.
        /// </summary>
        private EventHandler<MapViewDragDropDetectedEventArgs> _dragDropDetected;

        /// <summary>
        /// Происходит при необходимости начала перетаскивания элемента.
        /// </summary>
        public event EventHandler<MapViewDragDropDetectedEventArgs> DragDropDetected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _dragDropDetected = (EventHandler<MapViewDragDropDetectedEventArgs>)Delegate.Combine(_dragDropDetected, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _dragDropDetected = (EventHandler<MapViewDragDropDetectedEventArgs>)Delegate.Remove(_dragDropDetected, value);
            }
        }

        #endregion DragDropDetected

        #region ZoomChanging

        /// <summary>
        /// Raised before a step to a table zoom, and handlers can cancel it. Pan and scroll-bar
        /// ends raise it too, with MapScroll and the current factor on both sides. Cancel is not
        /// read in those cases.
        /// </summary>
        private EventHandler<MapViewZoomChangingEventArgs> _zoomChanging;

        /// <summary>
        /// Происходит перед изменением масштаба.
        /// </summary>
        public event EventHandler<MapViewZoomChangingEventArgs> ZoomChanging
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _zoomChanging = (EventHandler<MapViewZoomChangingEventArgs>)Delegate.Combine(_zoomChanging, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _zoomChanging = (EventHandler<MapViewZoomChangingEventArgs>)Delegate.Remove(_zoomChanging, value);
            }
        }

        #endregion ZoomChanging

        #region ZoomChanged

        /// <summary>
        /// Raised only after a table zoom step has been applied, never for a custom zoom.
        /// </summary>
        private EventHandler<MapViewZoomChangedEventArgs> _zoomChanged;

        /// <summary>
        /// Происходит при изменении масштаба.
        /// </summary>
        public event EventHandler<MapViewZoomChangedEventArgs> ZoomChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _zoomChanged = (EventHandler<MapViewZoomChangedEventArgs>)Delegate.Combine(_zoomChanged, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _zoomChanged = (EventHandler<MapViewZoomChangedEventArgs>)Delegate.Remove(_zoomChanged, value);
            }
        }

        #endregion ZoomChanged

        #region AfterPaint

        /// <summary>
        /// Raised at the end of each run-time paint. Exceptions from its handlers are swallowed.
        /// </summary>
        private EventHandler<PaintEventArgs> _afterPaint;

        /// <summary>
        /// Происходит после перерисовки карты.
        /// </summary>
        public event EventHandler<PaintEventArgs> AfterPaint
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                _afterPaint = (EventHandler<PaintEventArgs>)Delegate.Combine(_afterPaint, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                _afterPaint = (EventHandler<PaintEventArgs>)Delegate.Remove(_afterPaint, value);
            }
        }

        #endregion AfterPaint

        #endregion Public Events

        #region Construct/Destruct

        /// <summary>
        /// Инициализирует новый экземпляр <see cref="MapView"/>
        /// </summary>
        public MapView()
        {
            // Collections and the selection are hooked here, before any item can be added, so
            // every item and track is connected to the view.
            _mapItems.CollectionChanged += MapItemsCollectionChanged;

            _tracks.InsertingItem += TracksInsertingItem;
            _tracks.RemovingItem += TracksRemovingItem;
            _tracks.ClearingItems += TracksClearingItems;

            _selection.Changing += SelectionChanging;
            _selection.Changed += SelectionChanged;

            _selectionMode = MapViewSelectionMode.Rectangle;
            // The default tool is created here because the SelectionMode setter does nothing when
            // given the mode that is already current.
            _selectionTool = new RectangleSelectTool(this);

            _bindingCP = new ControlPointCollection();
        }

        /// <summary>
        /// Each track is unhooked while it is still in the collection, before the clear goes ahead.
        /// </summary>
        private void TracksClearingItems(object sender, ObservableCollectionClearItems<MapViewTrack> e)
        {
            for (int i = 0; i < _tracks.Count; i++)
            {
                UnhookTrackEvent(_tracks[i]);
            }
        }

        private void TracksRemovingItem(object sender, ObservableCollectionRemoveEventArgs<MapViewTrack> e)
        {
            // Reads the track through e.Index, so the item is still in place when this handler
            // runs.
            UnhookTrackEvent(_tracks[e.Index]);
        }

        private void TracksInsertingItem(object sender, ObservableCollectionInsertEventArgs<MapViewTrack> e)
        {
            HookTrackEvent(e.Item);
        }

        /// <summary>
        /// Gives the track a reference to this view and follows its property changes so visual
        /// edits repaint the view.
        /// </summary>
        private void HookTrackEvent(MapViewTrack track)
        {
            track.MapView = this;
            track.PropertyChanging += Track_PropertyChanging;
            track.PropertyChanged += Track_PropertyChanged;
        }
        private void UnhookTrackEvent(MapViewTrack track)
        {
            track.PropertyChanging -= Track_PropertyChanging;
            track.PropertyChanged -= Track_PropertyChanged;
            track.MapView = null;
        }

        /// <summary>
        /// Only the listed properties repaint the whole view. Any other property name changes
        /// nothing here.
        /// </summary>
        private void Track_PropertyChanged(object sender, MapViewTrackPropertyChanged e)
        {
            switch (e.PropertyName)
            {
                case "Visible":
                case "Color":
                case "TextColor":
                case "TextColorIndepended":
                case "Font":
                case "Width":
                case "LineCap":
                case "ViewableInterval":
                case "This":
                case "SplitInterval":
                case "DetectInterval":
                case "TrackPenDashStyle":
                    Redraw();
                    break;
            }
        }

        private static void Track_PropertyChanging(object sender, MapViewTrackPropertyChanging e)
        {
        }

        /// <summary>
        /// Очищает ресурсы, занятые элементом управления
        /// </summary>
        /// <param name="disposing">Если значение параметра равно <b>true</b>, то ресурсы очищаются, как управляемые, так и неуправляемые</param>
        protected override void Dispose(bool disposing)
        {
            // The _disposed flag makes repeated Dispose calls release resources only once, and
            // lets Draw refuse to run afterwards.
            if (!_disposed)
            {
                if (disposing)
                {
                    // Items are disposed and cleared inside an update batch, so the removals give
                    // one repaint at EndUpdate instead of one per item.
                    BeginUpdate();
                    _mapItems.ForEach(item => item.Dispose());
                    _mapItems.Clear();
                    _selection.Dispose();
                    EndUpdate();
                }
                // The original bitmap is selected back into the cache DC before the cache bitmap
                // is released, because GDI does not delete a bitmap that is still selected into a
                // DC.
                if (!ReferenceEquals(_cacheBitmap, null))
                {
                    _cacheDc.SelectObject(_oldBitmap);
                    _cacheBitmap.Dispose();
                    _cacheDc.Dispose();
                }
                _disposed = true;
            }
            base.Dispose(disposing);
        }

        #endregion Construct/Destruct

        #region Public Properties

        /// <summary>
        /// Получает фильтры.
        /// </summary>
        public int[] Filter
        {
            get
            {
                // Returns a copy; changing the array does not change the filters.
                return _filters.ToArray();
            }
        }

        /// <summary>
        /// Получает или задаёт смещение левой верхней точки в области видимости.
        /// </summary>
        public Point TopLeftOffset
        {
            get
            {
                // WinForms reports AutoScrollPosition as negative numbers, so the signs are
                // flipped to give a positive offset into the zoomed image.
                Point aspos = AutoScrollPosition;
                return new Point(-aspos.X, -aspos.Y);
            }
            set
            {
                if (IsDesignMode())
                    return;

                // Any selection in progress is dropped on every call, before the null-map and
                // no-change checks.
                _selection.Reset();

                if (Map == null)
                    return;

                // Clamps into the scroll range. With a zoomed width of 2000, a view 800 wide and X
                // = 1500, Min gives 1200. When the image is narrower than the view Min goes
                // negative, and Max then raises the value to 0.
                value.X = Math.Min(value.X, ZoomedImageSize.Width - ViewSize.Width);
                value.Y = Math.Min(value.Y, ZoomedImageSize.Height - ViewSize.Height);
                value.X = Math.Max(value.X, 0);
                value.Y = Math.Max(value.Y, 0);

                // Returns early when the offset is unchanged, so the cache is not shifted and
                // nothing is repainted.
                if (TopLeftOffset == value)
                    return;

                bool bothWays = TopLeftOffset.X != value.X && TopLeftOffset.Y != value.Y;
                // Moves the cached pixels by old minus new offset, so scrolling 10 pixels right
                // shifts the picture 10 pixels left. ShiftCacheBitmap also marks the cache stale.
                if (!ReferenceEquals(_cacheDc, null))
                {
                    ShiftCacheBitmap(new Size(TopLeftOffset.X - value.X, TopLeftOffset.Y - value.Y));
                }

                AutoScrollPosition = value;
                // Under Mono a scroll both ways repaints only the corner the two uncovered strips
                // share, so the rest of them would keep the old picture.
                if (bothWays)
                    Invalidate();
            }
        }

        /// <summary>
        /// Включает/отключает качественный вывод режим вывода.
        /// </summary>
        public bool BestQualityDraw
        {
            get
            {
                return _bestQualityDraw;
            }
            set
            {
                // The flag is kept even in design mode, but only a run-time change clears the
                // cache and repaints.
                _bestQualityDraw = value;
                if (IsDesignMode())
                    return;
                _validCacheBitmap = false;
                Redraw();
            }
        }

        /// <summary>
        /// Получает или задаёт значение, определяющее, можно ли выделять элементы.
        /// </summary>
        public bool CanSelectItem
        {
            get
            {
                // Selection is possible only when enabled, a map that can transform is loaded, and
                // the view is in Normal mode.
                return _isCanSelect && Map != null && _workMode == MapViewWorkMode.Normal && Map.CanTransform;
            }
            set
            {
                _isCanSelect = value;
            }
        }

        /// <summary>
        /// Получает или задаёт значение, определяющее, можно ли перетаскивать элементы.
        /// </summary>
        public bool CanDragItem
        {
            get
            {
                return _isCanDrag && Map != null && _workMode == MapViewWorkMode.Normal && Map.CanTransform;
            }
            set
            {
                _isCanDrag = value;
            }
        }

        /// <summary>
        /// Получает или задаёт режим работы.
        /// </summary>
        public MapViewWorkMode WorkMode
        {
            get
            {
                return _workMode;
            }
            set
            {
                _workMode = value;
                if (IsDesignMode())
                    return;
                // Entering Binding mode refreshes the editable copy from the map, or empties it
                // without a map. It then selects point 0, which moves or repaints the view and
                // needs the cursors loaded.
                if (_workMode == MapViewWorkMode.Binding)
                {
                    if (Map == null)
                    {
                        _bindingCP = new ControlPointCollection();
                    }
                    else
                    {
                        _bindingCP = new ControlPointCollection(Map.ControlPoints);
                        SelectedIndexControlPoint = 0;
                    }
                }
                Redraw();
            }
        }

        /// <summary>
        /// Получает или задаёт способ выделения.
        /// </summary>
        public MapViewSelectionMode SelectionMode
        {
            get
            {
                return _selectionMode;
            }
            set
            {
                // The tool is rebuilt only when the mode actually changes, and the new tool starts
                // with no shape being tracked.
                if (_selectionMode == value || IsDesignMode())
                    return;
                _selectionMode = value;
                switch (_selectionMode)
                {
                    case MapViewSelectionMode.Rectangle:
                        _selectionTool = new RectangleSelectTool(this);
                        break;
                    case MapViewSelectionMode.Ellipse:
                        _selectionTool = new EllipseSelectTool(this);
                        break;
                    case MapViewSelectionMode.Lasso:
                        _selectionTool = new LassoSelectTool(this);
                        break;
                }
            }
        }

        /// <summary>
        /// Получает или задаёт точки привязки.
        /// </summary>
        public ControlPointCollection ControlPoints
        {
            get
            {
                // Returns null without a map. In Binding mode it returns the editable copy,
                // otherwise the map's own points.
                if (Map == null)
                    return null;

                if (_workMode != MapViewWorkMode.Binding)
                    return Map.ControlPoints;

                return _bindingCP;
            }
            set
            {
                // A null value is ignored. The value goes to the map when one is loaded, and also
                // becomes the editable copy in Binding mode.
                if (value == null || IsDesignMode())
                    return;
                if (Map != null)
                    Map.ControlPoints = value;
                if (_workMode == MapViewWorkMode.Binding)
                    _bindingCP = value;
                Redraw();
            }
        }

        /// <summary>
        /// Получает выбранную точку привязки.
        /// </summary>
        public ControlPoint SelectedControlPoint
        {
            get
            {
                // Returns null outside Binding mode. The index needs no check here because the
                // setter keeps it within 0 to MaxCount − 1.
                if (_workMode != MapViewWorkMode.Binding)
                    return null;
                return _bindingCP[_selectedCP];
            }
        }

        /// <summary>
        /// Получает или задаёт индекс выбранной точки привязки.
        /// </summary>
        public int SelectedIndexControlPoint
        {
            get
            {
                if (_workMode != MapViewWorkMode.Binding)
                    return -1;

                return _selectedCP;
            }
            set
            {
                if (IsDesignMode())
                    return;
                // Accepts 0 to MaxCount − 1 and throws IndexOutOfRangeException otherwise. The
                // index is stored even outside Binding mode, but the cursor and view follow only
                // in Binding mode.
                if (value >= 0 && value < ControlPointCollection.MaxCount)
                {
                    _selectedCP = value;
                    if (_workMode == MapViewWorkMode.Binding)
                    {
                        if (Map != null)
                        {
                            // _cpCursors is filled in OnCreateControl, so this line needs the
                            // control to have been created.
                            Cursor = _cpCursors[value];
                            // A point already in view, or lying outside the map, is only
                            // repainted; otherwise the view is centred on it.
                            if (IsSeeImagePoint(_bindingCP[_selectedCP].XY) || !new Rectangle(Point.Empty, Map.ImageSize).Contains(_bindingCP[_selectedCP].XY))
                            {
                                Redraw();
                            }
                            else
                            {
                                SetCenterMap(_bindingCP[_selectedCP].XY);
                            }
                        }
                    }
                    return;
                }
                throw new IndexOutOfRangeException();
            }
        }

        /// <summary>
        /// Получает или задаёт карту.
        /// </summary>
        public MapSource Map
        {
            get
            {
                return _mapSource;
            }
            set
            {
                if (IsDesignMode())
                    return;

                if (Map != null)
                {
                    // InitializeMap runs for every assignment, null included, and rebuilds the
                    // zoom table, scroll range, offset and item locations.
                    _mapSource = null;
                }
                _mapSource = value;
                InitializeMap();
            }
        }

        /// <summary>
        /// Получает или задаёт значение, определяющее, показывать ли элементы.
        /// </summary>
        public bool ShowItems
        {
            get
            {
                return _showItems;
            }
            set
            {
                if (IsDesignMode())
                    return;
                if (value == _showItems)
                    return;
                _showItems = value;
                Redraw();
            }
        }

        /// <summary>
        /// Получает коллекцию элементов.
        /// </summary>
        public ListWithEvents<MapViewItem> Items
        {
            get
            {
                return _mapItems;
            }
        }

        /// <summary>
        /// Возвращает коллекцию треков.
        /// </summary>
        public MapViewTrackCollection Tracks
        {
            get
            {
                return _tracks;
            }
        }

        /// <summary>
        /// Получает коллекцию выделенных элементов.
        /// </summary>
        public ReadOnlyCollection<MapViewItem> SelectedItems
        {
            get
            {
                // Wraps the live list; the wrapper reflects later selection changes but cannot
                // change them.
                return new ReadOnlyCollection<MapViewItem>(_selectedMapItems);
            }
        }

        /// <summary>
        /// Получает или задаёт прямоугольник видимой карты.
        /// </summary>
        public Rectangle VisibleMapRectangle
        {
            get
            {
                // Unscales the zoomed view rectangle into map pixels. With offset (400,200), view
                // 800×600 and zoom 2:1 the result is (200,100,400,300).
                if (Map != null)
                    return ZoomFactor.UnscaleRectangle(new Rectangle(TopLeftOffset, ViewSize));

                return Rectangle.Empty;
            }
            set
            {
                SetVisibleMapRectangle(value, false);
            }
        }

        /// <summary>
        /// Получает или задаёт географический прямоугольник видимой карты.
        /// </summary>
        public GeoRectangle VisibleGeoMapRectangle
        {
            get
            {
                if (Map != null)
                    return Map.ImageRectangleToGeoRectangle(VisibleMapRectangle);

                return GeoRectangle.Empty;
            }
            set
            {
                SetVisibleGeoMapRectangle(value, false);
            }
        }

        /// <summary>
        /// Получает прямоугольник с размером элемента управления плюс текущее смещение и масштаб.
        /// </summary>
        public Rectangle ViewMapRectangleZoomed
        {
            get
            {
                // Uses ClientSize, so under Mono the area covered by scroll bars is included,
                // unlike ViewSize.
                return new Rectangle(TopLeftOffset, ClientSize);
            }
        }

        /// <summary>
        /// Получает или задаёт центр видимой карты.
        /// </summary>
        public Point CenterMap
        {
            get
            {
                // The centre of the visible map rectangle, in map pixels.
                if (Map != null)
                    return GaldaTix.Internal.Utils.CenterRectangle(VisibleMapRectangle);

                return Point.Empty;
            }
            set
            {
                // Unlike SetCenterMap, an out-of-range point is not rejected; SetCenterMapInternal
                // clamps it into the map.
                if (Map == null || IsDesignMode())
                    return;

                SetCenterMap(value);
            }
        }

        /// <summary>
        /// Получает выделение.
        /// </summary>
        public Selection Selection
        {
            get
            {
                return _selection;
            }
        }

        private bool CanMove
        {
            get
            {
                return Map != null;
            }
        }

        /// <summary>
        /// Получает минимальный масштаб.
        /// </summary>
        public ScaleFactor MinZoomFactor
        {
            get
            {
                // Needs a map: _scaleFactors is built only by BuildZoomFactors.
                return _scaleFactors[_minScaleIndex];
            }
        }

        /// <summary>
        /// Получает максимальный масштаб.
        /// </summary>
        public ScaleFactor MaxZoomFactor
        {
            get
            {
                return _scaleFactors[_maxScaleIndex];
            }
        }

        /// <summary>
        /// Получает или задаёт масштаб.
        /// </summary>
        public ScaleFactor ZoomFactor
        {
            get
            {
                // A custom zoom returns the stored factor. A table zoom returns its entry, with
                // 1:1 used if the index is -1.
                if (!_inTableZoomFactor)
                    return _zoomFactor;

                return _scaleFactors[_scaleIndex == -1 ? _100ScaleIndex : _scaleIndex];
            }
            set
            {
                // customFactor is passed on as the in-table flag. A table value keeps its own
                // index. A value below the smallest entry snaps to index min and one above the
                // largest snaps to index max; both stay in-table and raise the zoom events. A
                // value in between that is not in the table is kept as a custom zoom with index -1
                // and raises no events. With a 3/20 minimum, 0.1 snaps to 3/20, while 0.6 between
                // 1/2 and 3/4 stays custom.
                bool customFactor = true;
                int newIndex = Array.IndexOf(_scaleFactors, value);
                if (newIndex == -1)
                {
                    if (value.Ratio < MinZoomFactor.Ratio)
                    {
                        newIndex = _minScaleIndex;
                    }
                    else if (value.Ratio > MaxZoomFactor.Ratio)
                    {
                        newIndex = _maxScaleIndex;
                    }
                    else
                    {
                        customFactor = false;
                    }
                }
                // Zooms around the current centre and always reports the change as a zoom in.
                UpdateTopLefOffset(CenterMap, newIndex, value, MapViewZoomType.In, customFactor);
            }
        }

        /// <summary>
        /// Получает или задаёт отображать ли треки.
        /// </summary>
        public bool ShowTrack
        {
            get
            {
                return _showTracks;
            }
            set
            {
                if (IsDesignMode())
                    return;
                if (_showTracks == value)
                    return;
                _showTracks = value;
                Redraw();
            }
        }

        private Size ZoomedImageSize
        {
            get
            {
                // Needs a loaded map. It is the scroll extent and the clamp bound for
                // TopLeftOffset.
                return ZoomFactor.ScaleSize(Map.ImageSize);
            }
        }

        /// <summary>
        /// The client size less the scroll bars shown; under Mono ClientSize still holds them, and
        /// they lie over the view.
        /// </summary>
        private Size ViewSize
        {
            get
            {
                Size size = ClientSize;
                // On .NET, ClientSize already excludes the scroll bars, so it is used as is.
                if (Type.GetType("Mono.Runtime") == null)
                    return size;
                if (VScroll)
                    size.Width -= SystemInformation.VerticalScrollBarWidth;
                if (HScroll)
                    size.Height -= SystemInformation.HorizontalScrollBarHeight;
                return size;
            }
        }

        private bool IsNowSelect
        {
            get
            {
                return _selectionTool.Tracking;
            }
        }

        private MapViewItem MouseEnterLeaveMapViewItem
        {
            get
            {
                return _lastMouseEnterItem;
            }
            set
            {
                // Assigning the same item raises nothing. The leave event fires before the field
                // changes and the enter event after it, because both raise helpers read this
                // property and so report the old and new item respectively.
                if (ReferenceEquals(_lastMouseEnterItem, value))
                    return;
                if (_lastMouseEnterItem != null)
                {
                    RaiseItemMouseLeave();
                }
                _lastMouseEnterItem = value;
                if (value != null)
                {
                    RaiseItemMouseEnter();
                }
            }
        }
        #endregion Public Properties

        #region Protected Methods

        /// <summary>
        /// Вызывает созданию <see cref="MapView"/>
        /// </summary>
        protected override void OnCreateControl()
        {
            // Runs when the handle is created: double buffering and ResizeRedraw reduce flicker,
            // AutoScroll supplies the scroll bars, and the control point cursors are loaded here.
            base.OnCreateControl();
            DoubleBuffered = true;
            ResizeRedraw = true;
            AutoScroll = true;
            LoadCursors();
        }

        /// <summary>
        /// Вызывает перерисовку фона <see cref="MapView"/>
        /// </summary>
        /// <param name="pevent"></param>
        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // At run time the background is not erased, since OnPaint clears and copies the whole
            // clip itself.
            if (!IsDesignMode())
                return;
            base.OnPaintBackground(pevent);
        }

        #region On paint

        /// <summary>
        /// Вызывает перерисовку <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnPaint(PaintEventArgs e)
        {
            // Paints nothing while InitializeMap swaps maps; InitializeMap ends with Redraw to
            // repaint afterwards.
            if (_initializeMap)
                return;
            // The background is cleared first, so with no map, or outside the map image, the view
            // shows BackColor.
            e.Graphics.Clear(BackColor);
            if (IsDesignMode())
                return;

            OnPaintInternal(e);
            RaiseAfterPaintEvent(e);
        }


        private void OnPaintInternal(PaintEventArgs e)
        {
            PrepareCacheBitmaps(e);
            Draw(e.Graphics, e.ClipRectangle);
        }

        private void RaiseAfterPaintEvent(PaintEventArgs e)
        {
            // Handler exceptions are swallowed so a faulty subscriber cannot break painting.
            try
            {
                var handler = _afterPaint;
                if (handler != null)
                    handler(this, e);
            }
            catch { }
        }

        #endregion On paint

        #region WndProc/OnResize

        /// <summary>
        /// Keeps the off-screen bitmap at least as large as the client area, never smaller than
        /// 2×2. It grows when the client grows and never shrinks. It is created on the first paint
        /// as a bitmap compatible with the paint DC, and each new bitmap is cleared and marked
        /// stale.
        /// </summary>
        private void PrepareCacheBitmaps(PaintEventArgs e)
        {
            Size clientSize = ClientSize;
            if (clientSize.Width < 2)
                clientSize.Width = 2;
            if (clientSize.Height < 2)
                clientSize.Height = 2;
            if (_cacheBitmap != null)
            {
                Size oldSize = _cacheBitmap.Size;
                if (oldSize.Width < clientSize.Width ||
                    _cacheBitmap.Size.Height < clientSize.Height)
                {
                    // The original bitmap goes back into the DC before the old cache bitmap is
                    // released. Selecting the new one returns that original again, so _oldBitmap
                    // always refers to the DC's original bitmap.
                    _cacheDc.SelectObject(_oldBitmap);
                    _cacheBitmap.Dispose();
                    _cacheBitmap = null;
                    using (var dc = new DcHandle(e.Graphics))
                    {
                        _cacheBitmap = BitmapHandle.CreateCompatibleBitmap(dc, clientSize.Width, clientSize.Height);
                    }
                    _oldBitmap = _cacheDc.SelectObject(_cacheBitmap);
                    _validCacheBitmap = false;
                    ClearCacheBitmap();
                }
            }
            else
            {
                using (var dc = new DcHandle(e.Graphics))
                {
                    _cacheDc = DcHandle.CreateCompatibleDC(dc);
                    _cacheBitmap = BitmapHandle.CreateCompatibleBitmap(dc, clientSize.Width, clientSize.Height);
                    _oldBitmap = _cacheDc.SelectObject(_cacheBitmap);
                }
                _validCacheBitmap = false;
                ClearCacheBitmap();
            }
        }

        /// <summary>
        /// Fills the cache with BackColor so parts outside the map image do not keep stale pixels.
        /// It does nothing before the first paint creates the DC.
        /// </summary>
        private void ClearCacheBitmap()
        {
            if (ReferenceEquals(_cacheDc, null))
                return;
            IntPtr cacheHdc = _cacheDc.DangerousGetHandle();
            using (var graphics = Graphics.FromHdc(cacheHdc))
            {
                graphics.Clear(BackColor);
            }
        }

        /// <summary>
        /// Обрабатывает сообщения операционной системы.
        /// </summary>
        /// <param name="m">Отправленное сообщение</param>
        protected override void WndProc(ref Message m)
        {
            // при прокрутке кэш карты становится недействительным
            if (m.Msg == WM_HSCROLL || m.Msg == WM_VSCROLL)
            {
                _validCacheBitmap = false;
            }
            base.WndProc(ref m);
        }

        /// <summary>
        /// A finished move of a scroll bar is reported like a pan, as a scroll at the same zoom.
        /// </summary>
        protected override void OnScroll(ScrollEventArgs se)
        {
            // The event arguments carry the current factor twice. Cancel is not read.
            base.OnScroll(se);
            if (se.Type == ScrollEventType.EndScroll && _zoomChanging != null)
                _zoomChanging(this, new MapViewZoomChangingEventArgs(ZoomFactor, ZoomFactor, MapViewZoomType.MapScroll));
        }

        /// <summary>
        /// Вызывает изменение размера <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnResize(EventArgs e)
        {
            if (!IsDesignMode())
            {
                // Resizing makes the cache stale; the next paint grows the bitmap if needed and
                // renders the map again.
                _validCacheBitmap = false;
                ClearCacheBitmap();
            }
            base.OnResize(e);
        }
        #endregion WndProc/OnResize

        #region Mouse handle

        /// <summary>
        /// Вызывает срабатывание событий при клике мыши в границах <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            // Only a left click in Binding mode with a map does anything: it moves the selected
            // control point to the clicked map pixel, raises ControlPointChange with its index and
            // repaints.
            if (e.Button == MouseButtons.None || Map == null)
                return;
            if (_workMode != MapViewWorkMode.Binding || e.Button != MouseButtons.Left)
                return;
            _bindingCP[_selectedCP].XY = ClientToMap(e.Location);

            EventHandler<MapViewControlPointChangeEventArgs> handler = _controlPointChange;
            if (handler != null)
                handler(this, new MapViewControlPointChangeEventArgs(_selectedCP));
            Redraw();
        }
        /// <summary>
        /// Вызывает срабатывание событий при нажатии кнопки мыши в границах <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (Map == null)
                return;
            // A panel takes no focus on a click, and Ctrl must reach OnKeyDown/OnKeyUp here.
            Focus();

            _isMousePressDown = true;
            _prevMouseLocation = e.Location;

            // During a Ctrl session, a left press on a selectable item toggles it. A selected item
            // is dropped from the series list and an unselected one is added once, then
            // SelectionItemsChanging is raised. A Ctrl left press elsewhere does nothing.
            if (_keySelect && e.Button == MouseButtons.Left)
            {
                MapViewHitTest t = HitTest(e.Location);
                if (t.HitType == MapViewHitTestType.Item && t.Item.CanSelect)
                {
                    _keySelect = true;
                    if (t.Item.Selected)
                    {
                        _tmpSelectMapItems.Remove(t.Item);
                    }
                    else if (!_tmpSelectMapItems.Contains(t.Item))
                    {
                        _tmpSelectMapItems.Add(t.Item);
                    }
                    t.Item.Selected = !t.Item.Selected;

                    RaiseSelectionItemsChangingEvent(_tmpSelectMapItems);
                    return;
                }

            }
            else
            {
                // Check here any draggicatching
                _draggingRect = Rectangle.Empty;
                MapViewHitTest t = HitTest(e.Location);

                if (e.Button == MouseButtons.Left && t.HitType == MapViewHitTestType.Item)
                {
                    if (Control.ModifierKeys == Keys.None && CanDragItem)
                    {
                        // The drag area is centred on the press point.
                        Size dragSize = SystemInformation.DragSize;
                        // With a drag size of 4×4 and a press at (100,50), the area is
                        // (98,48,4,4).
                        _draggingRect = new Rectangle(new Point(
                            e.X - dragSize.Width / 2,
                            e.Y - dragSize.Height / 2), dragSize);
                        _dragHitTestResult = t;
                    }
                }
                else
                {
                    if (CanSelectItem)
                    {
                        _tmpSelectMapItems.Clear();
                        _selection.Reset();
                        // The tool gets the press in map pixels, so its shape stays fixed to the
                        // map through later pans and zooms.
                        Point p = ClientToMapInternal(e.Location);
                        MouseEventArgs e2 = new MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta);
                        _selectionTool.PerformMouseDown(e2);
                    }
                }

            }

        }

        /// <summary>
        /// Обрабатывает событие нажатия клавиши.
        /// </summary>
        /// <param name="e">Данные о нажатой клавише.</param>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // The first Ctrl key-down starts a session and clears the series list. Auto-repeated
            // key-downs are ignored because _keySelect is already set.
            if (e.KeyCode == Keys.ControlKey && !_keySelect)
            {
                _keySelect = true;
                _tmpSelectMapItems.Clear();
            }
        }

        /// <summary>
        /// Обрабатывает событие отпускания клавиши.
        /// </summary>
        /// <param name="e">Данные об отпущенной клавише.</param>
        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);
            // Releasing Ctrl ends the session and raises SelectionItemsChange once for the whole
            // series of Ctrl-clicks.
            if (!e.Control && e.KeyCode == Keys.ControlKey && _keySelect)
            {
                _keySelect = false;
                RaiseSelectionItemsChangeEvent();
            }
        }

        /// <summary>
        /// Вызывает срабатывание событий при отпускании кнопки мыши в границах <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            // The pan flag is read before being cleared, since it decides whether a scroll is
            // reported below.
            bool scrolled = _isMoving;
            _isMoving = false;
            if (!_isMousePressDown)
                return;
            _isMousePressDown = false;
            // Inside a Ctrl session the release changes nothing; the change event waits for Ctrl
            // to be released.
            if (_keySelect)
                return;

            // Ends a rubber band: the final shape replaces the selection, then the tool, the shape
            // and the series list are all cleared.
            if (CanSelectItem)
            {
                Point p = ClientToMapInternal(e.Location);
                MouseEventArgs e2 = new MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta);
                _selectionTool.PerformMouseUp(e2);
                SelectMapViewItems(false);
                _selectionTool.Reset();
                _selection.Reset();
                _tmpSelectMapItems.Clear();
            }
            // Each release marks the cache stale and repaints, so the map is rendered again with
            // full overlays and quality after a pan.
            _validCacheBitmap = false;
            Redraw();
            // A finished pan is reported as a scroll at the same zoom, so the host may switch to a
            // sharper map under the new view.
            if (scrolled && _zoomChanging != null)
                _zoomChanging(this, new MapViewZoomChangingEventArgs(ZoomFactor, ZoomFactor, MapViewZoomType.MapScroll));
        }

        /// <summary>
        /// Applies the selection shape to the items. With selecting true, during a drag, it undoes
        /// what the previous step selected, selects the items inside the shape and raises
        /// SelectionItemsChanging. With false, at release, it clears the whole selection first and
        /// raises SelectionItemsChange. An empty shape returns before anything changes, so the
        /// previous selection stays.
        /// </summary>
        private void SelectMapViewItems(bool selecting)
        {
            PdnGraphicsPath gp = _selection.CreatePath();
            var selectionRegion = new PdnRegion(gp);

            if (gp.IsEmpty)
                return;
            // The batch keeps the many Selected changes from repainting one by one; EndUpdate
            // repaints once.
            BeginUpdate();

            if (selecting)
            {
                foreach (var item in _tmpSelectMapItems)
                {
                    item.Selected = false;
                }
                _tmpSelectMapItems.Clear();
            }
            else
            {
                // Iterates a copy, because setting Selected to false removes the item from
                // _selectedMapItems through MapViewItem_SelectChange while the loop runs.
                foreach (var item in new List<MapViewItem>(_selectedMapItems))
                {
                    item.Selected = false;
                }
            }
            foreach (var item in _mapItems)
            {
                // An item qualifies when it can be selected, its select bounds converted to map
                // pixels meet the selection region, and its filter is shown.
                if (item.CanSelect && selectionRegion.IsVisible(ClientToMap(item.SelectBounds)))
                {
                    if (ApplyFilter(item))
                    {
                        item.Selected = true;
                        _tmpSelectMapItems.Add(item);
                    }
                }
            }
            EndUpdate();
            if (selecting)
            {
                RaiseSelectionItemsChangingEvent(_tmpSelectMapItems);
            }
            else
            {
                RaiseSelectionItemsChangeEvent();
            }
        }


        /// <summary>
        /// Вызывает срабатывание событий при перемещении кнопки мыши в границах <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (Map == null)
                return;

            // Hover tracking runs only when no button is held and no selection is being tracked;
            // otherwise the hovered item is cleared.
            if (!_isMousePressDown && !IsNowSelect)
            {
                // Check here any mouseenter/mouseleave item
                var ht = HitTest(e.Location);
                MouseEnterLeaveMapViewItem = ht.HitType == MapViewHitTestType.Item ? ht.Item : null;
            }
            else
            {
                MouseEnterLeaveMapViewItem = null;
                // Проверяем перетаскивание и меняем размер.
                Point d = new Point(_prevMouseLocation.X - e.Location.X, _prevMouseLocation.Y - e.Location.Y);
                _prevMouseLocation = e.Location;

                // Only a right-button move that actually changes position counts as panning.
                if (_isMousePressDown && d != Point.Empty && e.Button == MouseButtons.Right)
                {
                    _isMoving = true;
                }
                // Обрабатываем перемещение карты
                if (e.Button == MouseButtons.Right && CanMove)
                {
                    Point to = TopLeftOffset;
                    to.Offset(d);
                    // The setter clamps the new offset into the scroll range and shifts the cache.
                    // The selection is dropped for every pan step.
                    TopLeftOffset = to;
                    _selectionTool.Reset();
                    _selection.Reset();
                }
                if (e.Button == MouseButtons.Left)
                {
                    if (Control.ModifierKeys == Keys.None && CanDragItem && _draggingRect != Rectangle.Empty && !_draggingRect.Contains(e.Location))
                    {
                        // A drag is raised when the cursor leaves the drag area on any side. Returns at once
                        // after the drag event, since its handler may remove the item or change this control's state.
                        RaiseDragDropDetected();
                        // If this DragDrop does perform a Move, then our Item may have
                        // been deleted (i.e. layer.Remove(renderLayer)). 
                        // In that case we also should not execute any more code in this method.
                        return;
                    }
                    // Используем пользовательский способ выделения
                    if (CanSelectItem)
                    {
                        // The selection follows the mouse live on every move, but not during a
                        // Ctrl session.
                        if (!_keySelect)
                        {
                            Point p = ClientToMapInternal(e.Location);
                            MouseEventArgs e2 = new MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta);
                            _selectionTool.PerformMouseMove(e2);
                            SelectMapViewItems(true);
                        }

                    }
                }
            }
        }

        private void RaiseDragDropDetected()
        {
            var eventManager = _dragDropDetected;
            if (eventManager == null) return;
            // Reports the item from the hit test stored at the press.
            eventManager(this, new MapViewDragDropDetectedEventArgs(_dragHitTestResult.Item));
        }

        /// <summary>
        /// Вызывает срабатывание событий при уходе курсора с <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnMouseLeave(EventArgs e)
        {
            // The item that was under the cursor gets its leave event when the cursor leaves the
            // control.
            MouseEnterLeaveMapViewItem = null;
            base.OnMouseLeave(e);
        }

        /// <summary>
        /// Вызывает прокручивание колесика <see cref="MapView"/> в границах <see cref="MapView"/>
        /// </summary>
        /// <param name="e">Информация об событий</param>
        protected override void OnMouseWheel(MouseEventArgs e)
        {
            // The wheel takes one zoom step per event whatever the size of Delta, and zooms around
            // the current centre, not the cursor.
            if (e.Delta < 0)
            {
                ZoomOut();
            }
            else
            {
                ZoomIn();
            }
        }

        #endregion Mouse handle

        #endregion Protected Methods

        #region Public Methods

        #region Filter

        /// <summary>
        /// Добавляет фильтр.
        /// </summary>
        /// <param name="value">Значение фильтра</param>
        public void AddFilter(int value)
        {
            // A value already present is not added twice, but the view is repainted either way.
            if (!(_filters.Contains(value))) _filters.Add(value);
            Redraw();
        }

        /// <summary>
        /// Удаляет фильтр.
        /// </summary>
        /// <param name="value">Значение фильтра</param>
        public void RemoveFilter(int value)
        {
            // Removing an absent value leaves the list as it is.
            _filters.Remove(value);
            Redraw();
        }

        /// <summary>
        /// Очищает фильтры.
        /// </summary>
        public void ClearFilter()
        {
            _filters.Clear();
            Redraw();
        }

        /// <summary>
        /// Устанавливает фильтр.
        /// </summary>
        /// <param name="value">Значение фильтра</param>
        public void SetFilter(int value)
        {
            // The batch makes the clear and the add give a single repaint at EndUpdate.
            BeginUpdate();
            ClearFilter();
            AddFilter(value);
            EndUpdate();
        }

        #endregion

        /// <summary>
        /// Устанавливает видимый прямоугольник.
        /// </summary>
        /// <param name="rect">Прямоугольник</param>
        /// <param name="fitZoomForCenter">Сходится ли масштаб с центром</param>
        public void SetVisibleMapRectangle(Rectangle rect, bool fitZoomForCenter)
        {
            // The centre is taken before the rectangle is clipped to the image, so the view
            // centres on the requested centre. A clipped rectangle already equal to the view
            // returns at once.
            if (Map == null || IsDesignMode() || rect.Size.IsEmpty)
                return;
            Point center = GaldaTix.Internal.Utils.CenterRectangle(rect);
            rect = Rectangle.Intersect(rect, new Rectangle(Point.Empty, Map.ImageSize));
            if (rect == VisibleMapRectangle)
                return;
            // The zoom is the ratio of diagonals. A client of 800×600 has a diagonal of 1000; a
            // 400×300 rectangle has 500, so k = 2. With fitZoomForCenter the control diagonal
            // doubles to 2000 and k = 4. The ZoomFactor setter then snaps k to the table ends if
            // it lies outside them.
            double controlWidth = fitZoomForCenter ? ClientSize.Width * 2d : ClientSize.Width;
            double controlHeight = fitZoomForCenter ? ClientSize.Height * 2d : ClientSize.Height;
            double diag = Math.Sqrt((controlWidth * controlWidth) + (controlHeight * controlHeight));
            double rdiag = Math.Sqrt(rect.Width * rect.Width + rect.Height * rect.Height);
            double k = diag / rdiag;

            BeginUpdate();
            ZoomFactor = ScaleFactor.FromDouble(k);
            // Setting ZoomFactor already recentres on the old centre. This moves to the requested
            // centre, and the batch gives one repaint.
            SetCenterMapInternal(center);
            EndUpdate();
        }

        /// <summary>
        /// Устанавливает видимый прямоугольник.
        /// </summary>
        /// <param name="geoRect">Прямоугольник.</param>
        /// <param name="fitZoomForCenter">Сходится ли масштаб с центром</param>
        public void SetVisibleGeoMapRectangle(GeoRectangle geoRect, bool fitZoomForCenter)
        {
            if (Map == null || IsDesignMode() || geoRect.Size.IsEmpty)
                return;
            // The geo centre is taken before intersecting with the map's area. After
            // SetVisibleMapRectangle centres on the pixel rectangle, the view is centred again on
            // that geo point.
            GeoPoint geoCenter = geoRect.Center;
            geoRect = GeoRectangle.Intersect(Map.MapRectangle, geoRect);
            if (geoRect == VisibleGeoMapRectangle)
                return;
            Point mLeftTop = Map.GeoPointToPoint(geoRect.LeftTop);
            Point mBottomRight = Map.GeoPointToPoint(geoRect.RightBottom);
            Rectangle rect = Rectangle.FromLTRB(mLeftTop.X, mLeftTop.Y, mBottomRight.X, mBottomRight.Y);
            BeginUpdate();
            SetVisibleMapRectangle(rect, fitZoomForCenter);
            SetCenterMapInternal(Map.GeoPointToPoint(geoCenter));
            EndUpdate();
        }

        /// <summary>
        /// Пытается привязать точки к карте.
        /// </summary>
        /// <returns>Если палы привязаны, то истина.</returns>
        public bool TryBindControlPoints()
        {
            // Throws MapViewException without a map. It hands the edited points to the map and
            // reports whether the map can now convert between geo and pixel coordinates.
            CheckThrowMapNull();
            Map.ControlPoints = _bindingCP;
            return Map.CanTransform;
        }

        /// <summary>
        /// Очищает выделение.
        /// </summary>
        public void ClearSelection()
        {
            BeginUpdate();
            // Clearing Selected on each item updates _selectedMapItems through the item handlers.
            // No selection events are raised.
            _mapItems.ForEach(item => item.Selected = false);
            _selection.Reset();
            _lastSelectionRect = Rectangle.Empty;
            EndUpdate();
        }

        #region Shift Cache Bitmap

        /// <summary>
        /// Moves the cached pixels by the shift inside the client rectangle, leaving the uncovered
        /// strips as they were. The cache is marked stale, so the next paint renders the map again
        /// over it.
        /// </summary>
        private void ShiftCacheBitmap(Size shift)
        {
            _validCacheBitmap = false;
            Region scrollOverflowRegion = new Region();
            Rectangle updateRect;
            _cacheDc.ScrollDC(shift.Width, shift.Height, ClientRectangle, ClientRectangle, scrollOverflowRegion, out updateRect);
        }

        #endregion Shift Cache Bitmap

        #region LoadCursors

        private void LoadCursors()
        {
            // Resources are numbered from 1, so cursor index i uses resource i + 1.
            _cpCursors = new Cursor[ControlPointCollection.MaxCount];
            Assembly assembly = Assembly.GetExecutingAssembly();

            for (int i = 0; i < _cpCursors.Length; i++)
            {
                Stream stream = assembly.GetManifestResourceStream(string.Format("GaldaTix.Controls.MapView.cursors.{0}.cur", i + 1));
                _cpCursors[i] = new Cursor(stream);
            }
        }

        #endregion LoadCursors

        #region InitializeMap

        private void InitializeMap()
        {
            // The flag stops OnPaint while the scroll range and offset change below, and the cache
            // is cleared so the old map's picture is not shown.
            _initializeMap = true;
            _validCacheBitmap = false;
            ClearCacheBitmap();
            if (Map != null)
            {
                // Copies the map's points into the existing editable collection one index at a
                // time.
                for (int i = 0; i < ControlPointCollection.MaxCount; i++)
                    _bindingCP[i] = Map.ControlPoints[i];
                // The table must exist before ZoomedImageSize is read for the scroll range, since
                // that reads ZoomFactor.
                BuildZoomFactors();
                AutoScrollMinSize = ZoomedImageSize;
                TopLeftOffset = new Point(0, 0);
                // Item pixel locations are computed only when the map can convert geo points.
                // Tracks are detached and attached again so their MapView setter runs against the
                // new map.
                if (Map.CanTransform)
                {
                    BeginUpdate();
                    foreach (var item in _mapItems)
                    {
                        item.MapLocation = Map.GeoPointToPoint(item.LongLat);
                    }
                    foreach (var item in _tracks)
                    {
                        item.MapView = null;
                        item.MapView = this;
                    }
                    EndUpdate();
                }
            }
            else
            {
                // Without a map the control point cursor is removed and the scroll range
                // collapses.
                Cursor = Cursors.Default;
                AutoScrollMinSize = new Size(0, 0);
                TopLeftOffset = new Point(0, 0);
            }
            _initializeMap = false;
            Redraw();
        }

        /// <summary>
        /// Keeps each preset that gives a zoomed map of at least one tile and at most
        /// MaxImageDimension on each side; 1:1 is always kept. For a 4000×3000 map with 256-pixel
        /// tiles, 3/20 gives 600×450 and stays, while 5/1 gives 20000 and is dropped. The zoom then
        /// resets to the 1:1 entry in table mode.
        /// </summary>
        private void BuildZoomFactors()
        {
            List<ScaleFactor> factors = new List<ScaleFactor>();
            for (int i = 0; i < PresetScaleFactors.Length; i++)
            {
                ScaleFactor sf = PresetScaleFactors[i];
                int newW = sf.ScaleScalar(Map.Width);
                int newH = sf.ScaleScalar(Map.Height);

                if (sf == ScaleFactor.OneToOne ||
                    (newW >= Map.TileWidth && newH >= Map.TileHeight &&
                     newW <= MaxImageDimension && newH <= MaxImageDimension))
                {
                    factors.Add(sf);
                }
            }
            _inTableZoomFactor = true;
            _scaleFactors = factors.ToArray();
            _scaleIndex = _100ScaleIndex = factors.FindIndex(0, sf2 => sf2 == ScaleFactor.OneToOne);
            _minScaleIndex = 0;
            _maxScaleIndex = _scaleFactors.Length - 1;
        }

        #endregion InitializeMap

        #region Begin/End update

        /// <summary>
        /// Начинает обновление карты.
        /// </summary>
        public void BeginUpdate()
        {
            // Batches may nest; each BeginUpdate needs a matching EndUpdate.
            _beginUpdate++;
        }

        /// <summary>
        /// Заканчивает обновление карты.
        /// </summary>
        public void EndUpdate()
        {
            // The counter never goes below zero, so an extra EndUpdate only repaints. Reaching
            // zero repaints once for the whole batch.
            if ((_beginUpdate - 1) >= 0)
                _beginUpdate--;
            if (_beginUpdate == 0)
                Redraw();
        }

        #endregion Begin/End update

        #region Convert coordinats

        /// <summary>
        /// Преобразует клиентские координаты в координаты карты.
        /// </summary>
        /// <param name="clientPoint">Клентские координаты</param>
        public Point ClientToMap(Point clientPoint)
        {
            // Throws MapViewException without a map. The offset is added, then the zoom removed:
            // at 2:1 with offset (100,50), client (10,10) becomes (110,60) and then (55,30).
            CheckThrowMapNull();
            clientPoint = ClientToMapInternal(clientPoint);
            return clientPoint;
        }

        private Point ClientToMapInternal(Point clientPoint)
        {
            // Used where the caller has already checked for a map.
            clientPoint.Offset(TopLeftOffset);
            clientPoint = ZoomFactor.UnscalePoint(clientPoint);
            return clientPoint;
        }

        /// <summary>
        /// Преобразует клиентские координаты в координаты карты.
        /// </summary>
        /// <param name="clientRect">Клентские координаты</param>
        public Rectangle ClientToMap(Rectangle clientRect)
        {
            CheckThrowMapNull();
            clientRect.Offset(TopLeftOffset);
            return ZoomFactor.UnscaleRectangle(clientRect);
        }

        /// <summary>
        /// Преобразует координаты карты в координаты клиента.
        /// </summary>
        /// <param name="mapPoint">Координаты карты</param>
        public Point MapToClient(Point mapPoint)
        {
            CheckThrowMapNull();
            // Inverse of ClientToMap: the zoom is applied, then the offset subtracted.
            mapPoint = ZoomFactor.ScalePoint(mapPoint);
            mapPoint.Offset(-TopLeftOffset.X, -TopLeftOffset.Y);
            return mapPoint;
        }
        /// <summary>
        /// Преобразует координаты карты в координаты клиента.
        /// </summary>
        /// <param name="mapRect">Координаты карты</param>
        public Rectangle MapToClient(Rectangle mapRect)
        {
            CheckThrowMapNull();
            mapRect = ZoomFactor.ScaleRectangle(mapRect);
            mapRect.Offset(-TopLeftOffset.X, -TopLeftOffset.Y);
            return mapRect;
        }

        #endregion Convert coordinats

        #region Hit test

        /// <summary>
        /// Тестирует клик мыши и возвращает описание внутренностей <see cref="MapView"/>
        /// </summary>
        /// <param name="pt">точка нажатия</param>
        /// <returns>описание внутренностей <see cref="MapView"/></returns>
        public MapViewHitTest HitTest(Point pt)
        {
            // Needs a map, since ClientToMap throws without one. Only a point over the map image
            // is tested. The first visible item in list order whose SelectBounds, compared in
            // client coordinates, contains the point and whose filter is shown is returned;
            // otherwise the result is None.
            if (new Rectangle(Point.Empty, Map.ImageSize).Contains(ClientToMap(pt)))
            {
                foreach (MapViewItem item in _mapItems)
                {
                    if (item.Visible)
                    {
                        if (item.SelectBounds.Contains(pt))
                        {
                            if (ApplyFilter(item))
                                return new MapViewHitTest(MapViewHitTestType.Item, item);
                        }
                    }
                }
            }
            return new MapViewHitTest(MapViewHitTestType.None, null);

        }

        #endregion Hit test

        #region Exceptions test

        private void CheckThrowMapNull()
        {
            if (Map == null)
                throw new MapViewException("Карта не загружена (Map == null)");
        }

        private void CheckThrowMapPoint(Point mapPoint)
        {
            // Valid map points run from 0 to Width − 1 and from 0 to Height − 1.
            if (mapPoint.X < 0 || mapPoint.X >= Map.Width || mapPoint.Y < 0 || mapPoint.Y >= Map.Height)
                throw new ArgumentOutOfRangeException("mapPoint");
        }

        #endregion Exceptions test

        #region Curent visible map

        /// <summary>
        /// Возвращает значение, определяющее, видим ли она
        /// </summary>
        /// <param name="pt">точка для проверки</param>
        /// <returns>True, если пт в видимой области, False в противном случае</returns>
        public bool IsSeeImagePoint(Point pt)
        {
            // Compares in map pixels, so the point must be in map coordinates.
            return VisibleMapRectangle.Contains(pt);
        }

        /// <summary>
        /// Возвращает значение, определяющее, видим ли она
        /// </summary>
        /// <param name="imageRect">прямоугольник для проверки</param>
        /// <returns>True, если прямоугольник в видимой области, False в противном случае</returns>
        public bool IsSeeImageRectangle(RectangleF imageRect)
        {
            RectangleF intersect = RectangleF.Intersect(VisibleMapRectangle, imageRect);
            return !intersect.IsEmpty;
        }

        /// <summary>
        /// Возвращает центр к указанной точке
        /// </summary>
        /// <param name="pt">точка</param>
        public void SetCenterMap(Point pt)
        {
            if (Map == null)
                return;
            // Throws ArgumentOutOfRangeException for a point outside the map; without a map the
            // call does nothing.
            CheckThrowMapPoint(pt);
            SetCenterMapInternal(pt);
        }
        /// <summary>
        /// Возвращает центр к указанным координатам
        /// </summary>
        /// <param name="x">координаты x</param>
        /// <param name="y">координаты y</param>
        public void SetCenterMap(int x, int y)
        {
            SetCenterMap(new Point(x, y));
        }

        private void SetCenterMapInternal(Point pt)
        {
            // Clamps the centre into the map, zooms it, subtracts half the view to get the
            // top-left corner, then clamps that into the scroll range. For a 1000×800 map at 1:1
            // with a 400×300 view, the centre (950,100) gives (750,−50), which clamps to (600,0).
            pt.X = Math.Max(pt.X, 0);
            pt.Y = Math.Max(pt.Y, 0);
            pt.X = Math.Min(pt.X, Map.Width - 1);
            pt.Y = Math.Min(pt.Y, Map.Height - 1);
            pt = ZoomFactor.ScalePoint(pt);
            pt.Offset(-ViewSize.Width / 2, -(ViewSize.Height / 2));
            pt.X = Math.Max(pt.X, 0);
            pt.Y = Math.Max(pt.Y, 0);
            pt.X = Math.Min(pt.X, Math.Max(ZoomedImageSize.Width - ViewSize.Width, 0));
            pt.Y = Math.Min(pt.Y, Math.Max(ZoomedImageSize.Height - ViewSize.Height, 0));
            TopLeftOffset = Point.Round(pt);
        }

        #endregion Curent visible map

        #region Drawing

        #region Draw

        private void Draw(Graphics g, Rectangle clientClip)
        {
            if (_disposed)
            {
                return;
            }

            if (Map == null)
                return;


            // The clip is at least 1×1, and its padded copy covers at least one zoomed tile and
            // starts one pixel up and left when it can. ClientToMap then gives the map area to
            // render.
            clientClip.Width = Math.Max(clientClip.Width, 1);
            clientClip.Height = Math.Max(clientClip.Height, 1);
            Rectangle paddedClientClip = clientClip;
            paddedClientClip.Width = Math.Max(paddedClientClip.Width, ZoomFactor.ScaleScalar(Map.TileWidth));
            paddedClientClip.Height = Math.Max(paddedClientClip.Height, ZoomFactor.ScaleScalar(Map.TileHeight));
            if (paddedClientClip.X > 1)
                paddedClientClip.X -= 1;
            if (paddedClientClip.Y > 1)
                paddedClientClip.Y -= 1;
            Rectangle srcClip = ClientToMap(paddedClientClip);
            // Widened to whole tiles, so each tile is stretched from its own first pixel to the
            // same client pixels whatever clip paints it.
            srcClip = Rectangle.FromLTRB(srcClip.Left - srcClip.Left % Map.TileWidth, srcClip.Top - srcClip.Top % Map.TileHeight,
                (srcClip.Right + Map.TileWidth - 1) / Map.TileWidth * Map.TileWidth, (srcClip.Bottom + Map.TileHeight - 1) / Map.TileHeight * Map.TileHeight);
            DrawMapImage(g, clientClip, srcClip);
            // The map image is always drawn. Overlays are skipped while panning and inside an
            // update batch.
            if (_isMoving)
                return;
            if (_beginUpdate != 0)
                return;
            // Binding mode draws only the control points. Normal mode draws the selection, then
            // tracks, then items, so items sit on top.
            switch (_workMode)
            {
                case MapViewWorkMode.Binding:
                    DrawBinding(g);
                    break;
                case MapViewWorkMode.Normal:
                    DrawSelection(g);
                    DrawTracks(g, clientClip);
                    DrawClients(g, clientClip);
                    break;
            }
        }

        #region DrawTrack

        private void DrawTracks(Graphics g, Rectangle clientClip)
        {
            if (!_showTracks)
                return;
            // Tracks are clipped to the part of the clip over the map image. The narrowed clip
            // stays on g, so items drawn after the tracks are clipped the same way.
            Rectangle cr = ClientToMap(clientClip);
            cr.Intersect(new Rectangle(Point.Empty, Map.ImageSize));
            g.IntersectClip(MapToClient(cr));
            for (int i = 0; i < _tracks.Count; i++)
            {
                if (_tracks[i].Visible)
                    _tracks[i].Draw(g, ZoomFactor);
            }
        }

        #endregion DrawTrack

        #region MapDraw

        private void DrawMapImage(Graphics g, Rectangle clip, Rectangle rcMapSrc)
        {
            if (!_validCacheBitmap)
            {
                // Halftone stretching is used only with BestQualityDraw, and during a pan only at
                // zooms of 1 or more; otherwise the faster colour-on-colour mode is used.
                bool highQuality = _bestQualityDraw && (!_isMoving || ZoomFactor.Ratio >= 1);
                _cacheDc.SetStretchBltMode(highQuality ? DcHandle.StretchMode.Halftone : DcHandle.StretchMode.ColorOnColor);
                // The source's own client position is passed as the destination offset, so the map
                // (whose source starts at a tile's edge before the clip) draws where the view shows it.
                Map.Draw(_cacheDc, rcMapSrc, new Size(MapToClient(rcMapSrc.Location)), (float)ZoomFactor.Ratio);
                // Only a clip over the whole view leaves the whole cache drawn (under Mono a scroll
                // bar that goes away first paints the strip it uncovers).
                _validCacheBitmap = clip.Contains(new Rectangle(Point.Empty, ViewSize));
            }

            using (DcHandle graphicsDC = new DcHandle(g))
            {
                // Copies only the clip area from the cache to the screen, at the same position.
                graphicsDC.BitBlt(
                    clip.X,
                    clip.Y,
                    clip.Width,
                    clip.Height,
                    _cacheDc,
                    clip.X,
                    clip.Y,
                    DcHandle.RopMode.SrcCopy);
            }
        }

        #endregion MapDraw

        #region DrawBinding

        /// <summary>
        /// Draws three rings and the 1-based number for each active control point that is in view.
        /// The label moves to the upper left when it would not fit inside the view, less its scroll
        /// bars, at the lower right.
        /// </summary>
        private void DrawBinding(Graphics g)
        {
            if (Map == null)
                return;
            for (int i = 0; i < ControlPointCollection.MaxCount; i++)
            {
                if (IsSeeImagePoint(_bindingCP[i].XY) && _bindingCP[i].Active)
                {
                    Point p = MapToClient(_bindingCP[i].XY);

                    Pen p1 = i == _selectedCP ? _penSelectedCP : _penNormalCP;
                    SolidBrush s = i == _selectedCP ? _brushSelectedCP : _brushNormapCP;

                    g.DrawEllipse(p1, p.X - 6, p.Y - 6, 12, 12);
                    g.DrawEllipse(p1, p.X - 12, p.Y - 12, 24, 24);
                    g.DrawEllipse(p1, p.X - 18, p.Y - 18, 36, 36);

                    string cp = (i + 1).ToString();
                    SizeF size = g.MeasureString(cp, Font);
                    RectangleF vrect = new RectangleF(p.X + 12, p.Y + 12, size.Width, size.Height);
                    // A point at X 790 in an 800-wide view puts the label at 802, outside the
                    // view, so it is drawn 12 plus its width to the left and above the point.
                    if (RectangleF.Intersect(vrect, new Rectangle(Point.Empty, ViewSize)) != vrect)
                    {
                        p.X -= 12 + (int)size.Width;
                        p.Y -= 12 + (int)size.Height;
                    }
                    else
                    {
                        p.X += 12;
                        p.Y += 12;
                    }
                    g.DrawString(cp, Font, s, p.X, p.Y);
                }
            }
        }

        #endregion DrawBinding

        #region DrawClients

        private void DrawSelection(Graphics g)
        {
            if (!CanSelectItem)
                return;
            // отрисовка выделения
            PdnGraphicsPath path = _selection.CreatePath();
            if (path.IsEmpty)
                return;
            var m = new System.Drawing.Drawing2D.Matrix();
            m.Translate(-TopLeftOffset.X, -TopLeftOffset.Y);
            m.Scale((float)ZoomFactor.Ratio, (float)ZoomFactor.Ratio);
            path.Transform(m);
            path.CloseAllFigures();
            path.Flatten();
            g.FillPath(_selectionBrush, path);
        }

        /// <summary>
        /// Draws unselected items first and selected items last, so selected ones sit on top. Items
        /// outside the geo area of the clip are skipped unless their drawing reaches into the clip.
        /// </summary>
        private void DrawClients(Graphics g, Rectangle clientClip)
        {
            if (Map == null || !Map.CanTransform || WorkMode == MapViewWorkMode.Binding)
                return;
            if (!ShowItems)
                return;
            // The clip is converted to a geo rectangle over the map image so items can be tested
            // by their geo position.
            Rectangle imageRect = ClientToMap(clientClip);
            imageRect.Intersect(new Rectangle(Point.Empty, Map.ImageSize));
            GeoRectangle geoClipRect = Map.ImageRectangleToGeoRectangle(imageRect);
            for (int i = 0; i < _mapItems.Count; i++)
            {
                // Selected items are skipped in this pass and drawn in the second loop.
                if (_mapItems[i].Selected)
                    continue;
                if (!geoClipRect.Contains(_mapItems[i].LongLat) && !_mapItems[i].DrawBounds.IntersectsWith(clientClip))
                    continue;
                if (!ApplyFilter(_mapItems[i]))
                    continue;
                _mapItems[i].Draw(g);
            }
            for (int i = 0; i < _selectedMapItems.Count; i++)
            {
                if (!geoClipRect.Contains(_selectedMapItems[i].LongLat) && !_selectedMapItems[i].DrawBounds.IntersectsWith(clientClip))
                    continue;
                if (!ApplyFilter(_selectedMapItems[i]))
                    continue;
                _selectedMapItems[i].Draw(g);
            }
        }

        private bool ApplyFilter(MapViewItem mapViewItem)
        {
            // An item passes only when its Filter value is in the list, so an empty list passes
            // nothing.
            return _filters.Contains(mapViewItem.Filter);
        }

        #endregion DrawClients
        #endregion Draw

        #region Zoom In/Out

        /// <summary>
        /// Вызывает увеличение масштаба
        /// </summary>
        public void ZoomIn()
        {
            if (Map == null)
                return;
            // Zooms one step around the current centre; without a map nothing happens.
            ZoomInInternal(CenterMap);
        }

        /// <summary>
        /// Вызывает отдаление масштаба
        /// </summary>
        public void ZoomOut()
        {
            if (Map == null)
                return;
            ZoomOutInternal(CenterMap);
        }

        /// <summary>
        /// Вызывает увеличение масштаба
        /// </summary>
        public void ZoomIn(Point center)
        {
            if (Map == null)
                return;
            // An explicit centre must lie inside the map, or ArgumentOutOfRangeException is
            // thrown.
            CheckThrowMapPoint(center);
            ZoomInInternal(center);
        }

        /// <summary>
        /// Вызывает отдаление масштаба
        /// </summary>
        public void ZoomOut(Point center)
        {
            if (Map == null)
                return;
            CheckThrowMapPoint(center);
            ZoomOutInternal(center);
        }

        /// <summary>
        /// In table mode this steps to the next index, held at the last one. From a custom zoom it
        /// goes to the nearest table entry at or above the current ratio. The 1:1 argument is
        /// replaced by the table entry because the last argument is true.
        /// </summary>
        private void ZoomInInternal(Point center)
        {
            int newIndex;
            if (_inTableZoomFactor)
            {
                newIndex = _scaleIndex + 1;
                if (newIndex >= _scaleFactors.Length)
                    newIndex = _scaleFactors.Length - 1;
            }
            else
            {
                newIndex = FindNearestScaleIndex(ZoomFactor, false);
            }
            UpdateTopLefOffset(center, newIndex, ScaleFactor.OneToOne, MapViewZoomType.In, true);
        }
        /// <summary>
        /// Mirrors ZoomInInternal: the previous index, held at 0, or the nearest entry at or below
        /// a custom zoom.
        /// </summary>
        private void ZoomOutInternal(Point center)
        {
            int newIndex;
            if (_inTableZoomFactor)
            {
                newIndex = _scaleIndex - 1;
                if (newIndex < 0)
                    newIndex = 0;
            }
            else
            {
                newIndex = FindNearestScaleIndex(ZoomFactor, true);
            }
            UpdateTopLefOffset(center, newIndex, ScaleFactor.OneToOne, MapViewZoomType.Out, true);
        }

        /// <summary>
        /// Returns the closest table entry on one side of the ratio, with equal values allowed.
        /// With entries 1/4, 1/2, 3/4, 1 and a ratio of 0.6, the smaller side gives 1/2 and the
        /// larger 3/4. If no entry qualifies the 1:1 index is returned.
        /// </summary>
        private int FindNearestScaleIndex(ScaleFactor value, bool smaller)
        {
            double ratio = value.Ratio;
            double difference = double.MaxValue;
            int nearestIndex = _100ScaleIndex;
            for (int i = _minScaleIndex; i <= _maxScaleIndex; i++)
            {
                if (smaller && _scaleFactors[i].Ratio > ratio)
                    continue;
                if (!smaller && _scaleFactors[i].Ratio < ratio)
                    continue;
                double dif = Math.Abs(ratio - _scaleFactors[i].Ratio);
                if (dif < difference)
                {
                    difference = dif;
                    nearestIndex = i;
                }
            }
            return nearestIndex;
        }

        private void UpdateTopLefOffset(Point center, int newScaleIndex, ScaleFactor newZoomFactor, MapViewZoomType zoomType, bool inTableZoomFactor)
        {
            // Table zooms raise ZoomChanging first, and a cancel stops before any state changes.
            // Custom zooms raise no events.
            if (inTableZoomFactor && RaiseZoomChangingEvent(newScaleIndex, zoomType))
                return;

            _inTableZoomFactor = inTableZoomFactor;

            // A step to the same index, such as zooming in at the top of the table, changes
            // nothing after updating the mode flag.
            if (_inTableZoomFactor && _scaleIndex == newScaleIndex)
                return;
            _validCacheBitmap = false;
            ClearCacheBitmap();
            _scaleIndex = newScaleIndex;
            if (_inTableZoomFactor)
                newZoomFactor = _scaleFactors[_scaleIndex];
            _zoomFactor = newZoomFactor;
            // The scroll range is updated before recentring, because SetCenterMapInternal and the
            // TopLeftOffset setter both clamp against the new zoomed size.
            AutoScrollMinSize = ZoomedImageSize;
            SetCenterMapInternal(center);
            Redraw();

            if (_inTableZoomFactor)
                RaiseZoomChangedEvent(zoomType);
        }

        private bool RaiseZoomChangingEvent(int newZoomIndex, MapViewZoomType zoomType)
        {
            // Needs a valid table index, which custom zooms never reach because they skip this
            // call. Cancel is read back after all handlers have run.
            MapViewZoomChangingEventArgs e = new MapViewZoomChangingEventArgs(ZoomFactor, _scaleFactors[newZoomIndex], zoomType);
            var handler = _zoomChanging;
            if (handler != null)
                handler(this, e);
            return e.Cancel;
        }

        private void RaiseZoomChangedEvent(MapViewZoomType zoomType)
        {
            var handler = _zoomChanged;
            if (handler != null)
                handler(this, new MapViewZoomChangedEventArgs(zoomType));
        }

        #endregion Zoom In/Out

        private void RaiseSelectionItemsChangingEvent(List<MapViewItem> items)
        {
            var handler = _selectionCountChanging;
            // Handlers get a read-only view over the live series list, which later gestures
            // change.
            if (handler != null)
                handler(this, new MapViewSelectionItemsChangingEventArgs(items.AsReadOnly()));
        }

        private void RaiseSelectionItemsChangeEvent()
        {
            var handler = _selectionCountChanged;
            if (handler != null)
                handler(this, new MapViewSelectionItemsChangeEventArgs());
        }

        internal void Redraw()
        {
            // Only invalidates; painting follows through OnPaint, and nothing happens inside an
            // update batch.
            if (_beginUpdate == 0)
                Invalidate();
        }

        internal void Redraw(RectangleF rc)
        {
            // The rectangle is rounded to whole pixels before invalidating.
            if (_beginUpdate == 0)
                Invalidate(Rectangle.Round(rc));
        }

        internal void Redraw(Region region)
        {
            if (_beginUpdate == 0)
                Invalidate(region);
        }

        #endregion Drawing

        #region NavigateMapView

        /// <summary>
        /// Переход к указанному элементу MapView
        /// </summary>
        /// <param name="item">элемент MapView</param>
        public void SetCenterMap(MapViewItem item)
        {
            // A null item throws. The call is ignored without a map, for an empty geo position, or
            // for one outside the map's geo area; otherwise the view centres on the item's stored
            // pixel location.
            if (item == null)
                throw new ArgumentNullException("item");
            if (Map == null)
                return;
            if (item.LongLat.IsEmpty)
                return;
            if (!Map.MapRectangle.Contains(item.LongLat))
                return;
            SetCenterMapInternal(item.MapLocation);
        }

        /// <summary>
        /// Сделать указанный элемент видимым
        /// </summary>
        /// <param name="item">элемент MapView</param>
        public void EnsureVisible(MapViewItem item)
        {
            if (item == null)
                throw new ArgumentNullException("item");
            if (Map == null)
                return;
            // Scrolls only when the item's geo position is on the map but outside the visible geo
            // rectangle, centring on it.
            if (item.LongLat.IsEmpty || !Map.MapRectangle.Contains(item.LongLat))
                return;
            if (VisibleGeoMapRectangle.Contains(item.LongLat))
                return;
            SetCenterMapInternal(item.MapLocation);
        }

        #endregion NavigateMapView

        #endregion Public Methods

        #region Private methods

        #region DesignMode

        private bool IsDesignMode()
        {
            // A sited control reports its designer flag. An unsited one scans the call stack from
            // frame 4 to the second-last frame for a method declared by a type implementing
            // IDesignerHost.
            if (Site != null)
            {
                return Site.DesignMode;
            }
            else
            {
                StackTrace stackTrace = new StackTrace();
                int upper = stackTrace.FrameCount - 1;
                for (int i = 4; i < upper; i++)
                {
                    Type declaringType = stackTrace.GetFrame(i).GetMethod().DeclaringType;
                    if (typeof(IDesignerHost).IsAssignableFrom(declaringType))
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        #endregion DesignMode

        #region Item Events Handle

        private void AddItem(IEnumerable<MapViewItem> items)
        {
            // Each added item is attached to this view, hooked for events and entered in the
            // selected list if already selected. Its pixel location is computed when the map can
            // convert geo points.
            foreach (MapViewItem item in items)
            {
                item.MapView = this;
                item.LongLatChange += MapViewItem_LongLatChange;
                item.SelectChange += MapViewItem_SelectChange;
                item.ItemPropertyChange += MapViewItem_ItemPropertyChange;
                if (item.Selected)
                {
                    _selectedMapItems.Add(item);
                }
                if (Map != null && Map.CanTransform)
                    item.MapLocation = Map.GeoPointToPoint(item.LongLat);
            }
            Redraw();
        }

        private void RemoveItem(IEnumerable<MapViewItem> items)
        {
            // Unhooks each removed item and drops it from the selected list if selected, so later
            // changes to it no longer reach this view.
            foreach (MapViewItem item in items)
            {
                item.MapView = null;
                item.LongLatChange -= MapViewItem_LongLatChange;
                item.SelectChange -= MapViewItem_SelectChange;
                item.ItemPropertyChange -= MapViewItem_ItemPropertyChange;
                if (item.Selected)
                {
                    _selectedMapItems.Remove(item);
                }
            }
            Redraw();
        }

        private void RaiseItemMouseEnter()
        {
            // Reports the item now under the cursor, read after the field is updated.
            var handler = _itemMouseEnter;
            if (handler != null)
                handler(this, new MapViewItemMouseEnterEventArgs(MouseEnterLeaveMapViewItem));
        }
        private void RaiseItemMouseLeave()
        {
            var handler = _itemMouseLeave;
            if (handler != null)
                handler(this, new MapViewItemMouseLeaveEventArgs(MouseEnterLeaveMapViewItem));
        }

        #endregion Item Events Handle

        #region Selection Events Handle

        private void SelectionChanged(object sender, EventArgs e)
        {
            // Repaints the union of the old and new selection bounds, converted to client pixels.
            // Nothing is invalidated here when no old bounds were recorded, when the union reaches
            // outside the client area, or when it has zero size.
            if (_lastSelectionRect.IsEmpty || Map == null)
                return;
            PdnGraphicsPath gp = _selection.CreatePath();
            Rectangle ur = Rectangle.Union(gp.GetBounds().RoundRectangle(), _lastSelectionRect);

            ur = MapToClient(ur);
            if (ur.Left < 0 || ur.Top < 0 || ur.Left > ClientRectangle.Right || ur.Top > ClientRectangle.Bottom ||
                ur.Right < 0 || ur.Bottom < 0 || ur.Right > ClientRectangle.Right || ur.Bottom > ClientRectangle.Bottom ||
                ur.Width == 0 || ur.Height == 0)
                return;

            Invalidate(ur);
        }

        private void SelectionChanging(object sender, EventArgs e)
        {
            if (Map == null)
                return;
            // Records the path bounds before the change so SelectionChanged can repaint the area
            // the old shape covered.
            PdnGraphicsPath gp = _selection.CreatePath();
            _lastSelectionRect = gp.GetBounds().RoundRectangle();
        }

        #endregion Selection Events Handle

        #region ItemCollection Events Handle

        private void MapItemsCollectionChanged(object sender, ListWithEventsEventArgs<MapViewItem> e)
        {
            // Only Added and Remove actions hook or unhook items; any other action changes nothing
            // here.
            switch (e.Action)
            {
                case ListWithEventsChangeAction.Added:
                    AddItem(e.Items);
                    break;
                case ListWithEventsChangeAction.Remove:
                    RemoveItem(e.Items);
                    break;
            }
        }

        private void MapViewItem_SelectChange(object sender, MapViewItemEventArgs e)
        {
            // Keeps _selectedMapItems in step with each item's Selected flag, adding an item only
            // once, and repaints the item's area when it lies in the visible geo area.
            if (e.Item.Selected)
            {
                if (!_selectedMapItems.Contains(e.Item))
                {
                    _selectedMapItems.Add(e.Item);
                }
            }
            else
            {
                _selectedMapItems.Remove(e.Item);
            }

            if (VisibleGeoMapRectangle.Contains(e.Item.LongLat))
            {
                Redraw(e.Item.DrawBounds);
            }
        }

        private void MapViewItem_ItemPropertyChange(object sender, MapViewItemEventArgs e)
        {
            // Without a map that converts geo points nothing is repainted.
            if (Map == null || !Map.CanTransform)
                return;

            if (VisibleGeoMapRectangle.Contains(e.Item.LongLat))
            {
                Redraw(e.Item.DrawBounds);
            }
        }

        private void MapViewItem_LongLatChange(object sender, MapViewItemLongLatChangeEventArgs e)
        {
            if (Map == null || !Map.CanTransform)
                return;

            // The old area is repainted before the move, then the pixel location is recomputed and
            // the area, read again, is repainted at the new position.
            if (!e.Item.DrawBounds.IsEmpty)
            {
                GeoRectangle geoViewRect = VisibleGeoMapRectangle;
                if (geoViewRect.Contains(e.Item.LongLat))
                {
                    Redraw(e.Item.DrawBounds);
                }
            }
            e.Item.MapLocation = Map.GeoPointToPoint(e.Item.LongLat);
            if (VisibleGeoMapRectangle.Contains(e.Item.LongLat))
            {
                Redraw(e.Item.DrawBounds);
            }
        }

        #endregion ItemCollection Events Handle

        #endregion Private methods
    }

}
