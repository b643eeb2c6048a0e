/*
 * Holds track points kept sorted by their CompareTo and renders the part inside a time window onto
 * an attached MapView. Add inserts each point at a binary-search position. The bounding box and
 * track length are cached and rebuilt lazily after changes. Once MapView is set,
 * UpdateViewablePoints projects the window's points into map coordinates, interpolates extra
 * points where the window cuts a segment, and records indices where a time gap breaks the line.
 * Setters raise PropertyChanging, store the value, then raise PropertyChanged, whose handler drops
 * the cached pen or rebuilds the viewable points before listeners run. Draw walks viewablePoints
 * to paint segments, markers and time labels.
 */
using System;
using System.Collections.Generic;
using PaintDotNet;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.Serialization;
using System.Security.Permissions;
using GaldaTix.Internal;

namespace GaldaTix.Controls.MapView
{
    public class MapViewTrack : ICollection<MapViewTrackPoint>, IDisposable
    {
        /// <summary>
        /// These names are passed to OnPropertyChanging and OnPropertyChanged. OnPropertyChanged
        /// switches on them to decide whether to drop the cached pen or rebuild the viewable
        /// points.
        /// </summary>
        internal const string VisibleProperty = "Visible";
        internal const string ColorProperty = "Color";
        internal const string TextColorProperty = "TextColor";
        internal const string TextColorIndependedProperty = "TextColorIndepended";
        internal const string FontProperty = "Font";
        internal const string WidthProperty = "Width";
        internal const string LineCapProperty = "LineCap";
        internal const string TrackPenDashStyleProperty = "TrackPenDashStyle";
        internal const string ViewableIntervalProperty = "ViewableInterval";
        internal const string DetectIntervalProperty = "DetectInterval";
        internal const string SplitIntervalProperty = "SplitInterval";
        internal const string ThisProperty = "This";

        internal static readonly string[] BasePropertyName =
            new string[]
        {
            VisibleProperty,
            ColorProperty,
            WidthProperty,
            LineCapProperty,
            ViewableIntervalProperty,
            ThisProperty,
        };

        #region Fields (19)

        /// <summary>
        /// Kept in the order GetSortedIndex gives. Interval reads the first and last entries as the
        /// track's time bounds.
        /// </summary>
        private readonly List<MapViewTrackPoint> points = new List<MapViewTrackPoint>();
        public event EventHandler<MapViewTrackPropertyChanging> PropertyChanging;
        public event EventHandler<MapViewTrackPropertyChanged> PropertyChanged;
        private bool visible = true;
        private MapView mapView;
        /// <summary>
        /// Bounding-box cache, valid only while pointsChanged is false; the GeoRectangle getter
        /// rebuilds it.
        /// </summary>
        private GeoRectangle geoRect;
        private DateTimeInterval viewableInterval;
        /// <summary>
        /// Map-space points for the visible part of the track. When the start is clipped, index 0
        /// is an interpolated point, so index j maps to points[j - 1 + startOffset].
        /// </summary>
        private Point[] viewablePoints;
        /// <summary>
        /// Index in points of the first point inside the window. It is 0 when nothing is cut at the
        /// start or nothing is visible.
        /// </summary>
        private int startOffset;
        /// <summary>
        /// Set when the window cuts the track before its first or after its last point. The first
        /// or last viewable point is then an interpolated one, and DrawImplementation labels it
        /// with the window's start or end time.
        /// </summary>
        private bool startTruncated, endTruncated;
        private Color color;
        private Color textColor;
        private bool textColorIndepended;
        private float width;
        /// <summary>
        /// Built lazily by TrackPen. OnPropertyChanged disposes it and sets it to null after a
        /// Color or Width change.
        /// </summary>
        private Pen cachedPen;
        private DashStyle dashStyle;
        private CustomLineCap trackLineCapStart;
        private CustomLineCap trackLineCapEnd;
        /// <summary>
        /// Set by Add and Remove. It tells the GeoRectangle getter to rebuild geoRect on its next
        /// read.
        /// </summary>
        private bool pointsChanged;
        private Font textFont;
        private bool detectInterval;
        /// <summary>
        /// Gap threshold. While it is zero, DrawImplementation draws every segment whatever the
        /// recorded split indices.
        /// </summary>
        private TimeSpan splitInterval = TimeSpan.Zero;
        /// <summary>
        /// Indices into viewablePoints whose incoming segment is not drawn. Index 0 is always
        /// present when anything is visible, but the draw loop starts at 1.
        /// </summary>
        private int[] splitIntervalIndex;

        private bool showStartCap = true;
        private bool showEndCap = true;
        private bool showText = true;
        private bool showTrackPoint = true;
        /// <summary>
        /// -1 means not computed. Add, Remove, Clear, DetectInterval and SplitInterval reset it so
        /// TrackLength recomputes lazily.
        /// </summary>
        private double cachedTrackLength = -1;

        #endregion Fields

        #region Constructors (2)

        public MapViewTrack()
        {
        }

        /// <summary>
        /// Each item goes through the sorted insert in Add, so the input order does not matter. A
        /// null list throws ArgumentNullException.
        /// </summary>
        public MapViewTrack(IEnumerable<MapViewTrackPoint> pointList)
        {
            if (pointList == null)
                throw new ArgumentNullException("pointList");
            foreach (var item in pointList)
                Add(item);
        }

        #endregion Constructors

        #region Properties (23)

        #region Public (20)

        public object Tag { get; set; }

        public MapViewTrackPoint this[int index]
        {
            get
            {
                if ((index < 0) || (index > points.Count))
                    throw new ArgumentOutOfRangeException("index");
                return points[index];
            }
            set
            {
                if ((index < 0) || (index > points.Count))
                    throw new ArgumentOutOfRangeException("index");
                var mvtp = points[index];
                // Only the position may be replaced. A point with a different time throws, and a
                // point at the same GeoPoint returns without raising any event.
                if (mvtp.Time != value.Time)
                    throw new MapViewTrackBadTrackPointException("Нельзя поменять время у существующей точки трека.");
                if (this[index].GeoPoint == value.GeoPoint)
                    return;
                // ThisProperty makes OnPropertyChanged rebuild the viewable points for the new
                // position before listeners are told.
                OnPropertyChanging(ThisProperty);
                points[index] = value;
                OnPropertyChanged(ThisProperty);
            }
        }

        /// <summary>
        /// Цвет трека.
        /// </summary>
        public Color Color
        {
            get
            {
                return color;
            }
            set
            {
                // This is the pattern for the notifying setters: an equal value returns silently.
                // Otherwise Changing is raised, the value is stored, then Changed is raised, and
                // for Color the Changed handler disposes the cached pen so the next draw uses the
                // new color.
                if (color == value)
                    return;
                OnPropertyChanging(ColorProperty);
                color = value;
                OnPropertyChanged(ColorProperty);
            }
        }
        public Color TextColor
        {
            get
            {
                return textColor;
            }
            set
            {
                if (textColor == value)
                    return;
                OnPropertyChanging(TextColorProperty);
                textColor = value;
                OnPropertyChanged(TextColorProperty);
            }
        }
        /// <summary>
        /// When true, labels are drawn in TextColor; when false, they use the track Color (see
        /// DrawImplementation).
        /// </summary>
        public bool TexColorIndepended
        {
            get
            {
                return textColorIndepended;
            }
            set
            {
                if (textColorIndepended == value)
                    return;
                OnPropertyChanging(TextColorIndependedProperty);
                textColorIndepended = value;
                OnPropertyChanged(TextColorIndependedProperty);
            }
        }
        /// <summary>
        /// The font DrawString uses for the outline passes and the label itself.
        /// </summary>
        public Font Font
        {
            get
            {
                return textFont;
            }
            set
            {
                if (textFont == value)
                    return;
                OnPropertyChanging(FontProperty);
                textFont = value;
                OnPropertyChanged(FontProperty);
            }
        }
        /// <summary>
        /// Ширина трека.
        /// </summary>
        public float Width
        {
            get
            {
                return width;
            }
            set
            {
                // A real change of width disposes the cached pen through OnPropertyChanged, so
                // TrackPen is rebuilt with the new width.
                if (width == value)
                    return;
                OnPropertyChanging(WidthProperty);
                width = value;
                OnPropertyChanged(WidthProperty);
            }
        }

        /// <summary>
        /// Признак видимости.
        /// </summary>
        public bool Visible
        {
            get
            {
                return visible;
            }
            set
            {
                if (visible == value)
                    return;
                OnPropertyChanging(VisibleProperty);
                visible = value;
                OnPropertyChanged(VisibleProperty);
            }
        }



        public DateTimeInterval ViewableInterval
        {
            get
            {
                return viewableInterval;
            }
            set
            {
                // Can only be set while attached to a MapView; otherwise MapViewTrackException is
                // thrown. The Changed handler rebuilds viewablePoints for the new window, and
                // DateTimeInterval.Empty means the whole track.
                if (mapView == null)
                    throw new MapViewTrackException("Установка интервала не возможна, трек не добавлен в MapView.");
                if (viewableInterval == value)
                    return;
                OnPropertyChanging(ViewableIntervalProperty);
                viewableInterval = value;
                OnPropertyChanged(ViewableIntervalProperty);
            }
        }



        /// <summary>
        /// Минимальный интервал, который начинает трек (за меньшие интервалы трек рисуется без пробелов).
        /// </summary>
        public TimeSpan SplitInterval
        {
            get
            {
                return splitInterval;
            }
            set
            {
                // PropertyChanging is raised every time, but PropertyChanged only while attached;
                // when detached, UpdateViewablePoints would return at once anyway. The length
                // cache is reset in both cases.
                if (value == splitInterval)
                    return;
                OnPropertyChanging(SplitIntervalProperty);
                splitInterval = value;
                cachedTrackLength = -1;
                if (mapView != null)
                    OnPropertyChanged(SplitIntervalProperty);
            }
        }

        /// <summary>
        /// Искать ли интревалы, или зак-но считать что if t1>t2 then t:=t2.
        /// </summary>
        public bool DetectInterval
        {
            get
            {
                return detectInterval;
            }
            set
            {
                // The length cache is reset because UpdateTrackLength leaves out gap segments only
                // while this is on.
                if (value == detectInterval)
                    return;
                OnPropertyChanging(DetectIntervalProperty);
                detectInterval = value;
                cachedTrackLength = -1;
                OnPropertyChanged(DetectIntervalProperty);
            }
        }


        public DateTimeInterval Interval
        {
            get
            {
                // Relies on the sorted list, taking the first and last points' times. An empty
                // track gives DateTimeInterval.Empty.
                if (this.Count == 0)
                    return DateTimeInterval.Empty;
                var minForTrack = points[0];
                var maxForTrack = points[points.Count - 1];
                return new DateTimeInterval(minForTrack.Time, maxForTrack.Time);
            }
        }

        public GeoRectangle GeoRectangle
        {
            get
            {
                // The box is rebuilt only when Add or Remove flagged a change since the last read.
                if (pointsChanged)
                {
                    UpdateGeoRectangle();
                    pointsChanged = false;
                }
                return geoRect;
            }
        }

        public bool ShowText
        {
            get
            {
                return showText;
            }
            set
            {
                // These Show* setters raise no event and request no redraw; the flag takes effect
                // at the next Draw.
                if (value == showText)
                    return;
                showText = value;
            }
        }

        public bool ShowStartCap
        {
            get
            {
                return showStartCap;
            }
            set
            {
                if (value == showStartCap)
                    return;
                showStartCap = value;
            }
        }

        public bool ShowEndCap
        {
            get
            {
                return showEndCap;
            }
            set
            {
                if (value == showEndCap)
                    return;
                showEndCap = value;
            }
        }

        public bool ShowTrackPoint
        {
            get
            {
                return showTrackPoint;
            }
            set
            {
                if (value == showTrackPoint)
                    return;
                showTrackPoint = value;
            }
        }

        public double TrackLength
        {
            get
            {
                // -1 is the not-computed mark. The length is computed once and reused until Add,
                // Remove, Clear, DetectInterval or SplitInterval resets it.
                if (cachedTrackLength == -1)
                    UpdateTrackLength();
                return cachedTrackLength;
            }
        }

        public DashStyle TrackPenDashStyle
        {
            get
            {
                return TrackPen.DashStyle;
            }
            set
            {
                // This edits the cached pen directly and keeps the style for the pen made again
                // after a Color, Width or LineCap change.
                if (TrackPen.DashStyle == value)
                    return;
                TrackPen.DashStyle = dashStyle = value;
            }
        }

        #endregion Public

        #region Protected (1)

        protected Pen TrackPen
        {
            // The pen is built on first use from Color, Width and the saved dash style. The arrow
            // caps are created only once, reused by every later pen, and assigned to both ends.
            get
            {
                if (cachedPen != null)
                    return cachedPen;
                cachedPen = new Pen(Color)
                {
                    Width = Width,
                    DashStyle = dashStyle,
                };
                if (trackLineCapStart == null)
                {
                    // The start cap is a chevron of two strokes from the origin to (5, 5) and (-5,
                    // 5). It has a null fill path, so it is stroked only, with base inset -2. The
                    // end cap mirrors it with y = -5.
                    var path = new System.Drawing.Drawing2D.GraphicsPath();
                    path.AddLine(new Point(0, 0), new Point(5, 5));
                    path.AddLine(new Point(0, 0), new Point(-5, 5));
                    trackLineCapStart = new System.Drawing.Drawing2D.CustomLineCap(null, path, System.Drawing.Drawing2D.LineCap.Flat, -2);
                    path = new System.Drawing.Drawing2D.GraphicsPath();
                    path.AddLine(new Point(0, 0), new Point(5, -5));
                    path.AddLine(new Point(0, 0), new Point(-5, -5));
                    trackLineCapEnd = new System.Drawing.Drawing2D.CustomLineCap(null, path, System.Drawing.Drawing2D.LineCap.Flat, -2);
                }
                cachedPen.StartCap = System.Drawing.Drawing2D.LineCap.Custom;
                cachedPen.EndCap = System.Drawing.Drawing2D.LineCap.Custom;
                cachedPen.CustomStartCap = trackLineCapStart;
                cachedPen.CustomEndCap = trackLineCapEnd;
                return cachedPen;
            }
        }
        #endregion Protected

        #region Internal (1)

        internal MapView MapView
        {
            get
            {
                return mapView;
            }
            set
            {
                // Attaching recomputes viewablePoints at once, since they are in the map's
                // coordinates; setting null only detaches.
                if (mapView == value)
                    return;
                mapView = value;
                if (mapView != null)
                    UpdateViewablePoints();
            }
        }

        #endregion Internal

        #endregion Properties

        #region Methods (14)

        // Internal Methods (1) 

        internal void Draw(Graphics g, ScaleFactor scaleFactor)
        {
            DrawImplementation(g, scaleFactor);
        }

        // Protected Methods (5) 

        protected virtual void DrawImplementation(Graphics g, ScaleFactor scaleFactor)
        {
            // Lines need at least two viewable points; the labels further down are drawn for any
            // count.
            if (viewablePoints.Length > 1)
            {
                #region Рисование трека

                // Each segment runs from viewablePoints[i - 1] to viewablePoints[i], so the loop
                // starts at 1 with the first point already held in prevPoint.
                int i = 1;
                if (ShowStartCap)
                {
                    TrackPen.StartCap = System.Drawing.Drawing2D.LineCap.Custom;
                    TrackPen.CustomStartCap = trackLineCapStart;
                }
                else
                    TrackPen.StartCap = System.Drawing.Drawing2D.LineCap.NoAnchor;
                // Map coordinates go through the view's MapToClient and are then clamped by
                // ClipPoint before reaching GDI+.
                Point prevPoint = ClipPoint(mapView.MapToClient(viewablePoints[0]));
                DrawPoint(g, prevPoint);

                Point point;
                for (; i < viewablePoints.Length; i++)
                {
                    if (ShowEndCap && i == viewablePoints.Length - 1)
                    {
                        TrackPen.EndCap = System.Drawing.Drawing2D.LineCap.Custom;
                        TrackPen.CustomEndCap = trackLineCapEnd;
                    }
                    else
                        TrackPen.EndCap = System.Drawing.Drawing2D.LineCap.NoAnchor;
                    TrackPen.SetLineCap(System.Drawing.Drawing2D.LineCap.SquareAnchor, System.Drawing.Drawing2D.LineCap.NoAnchor, System.Drawing.Drawing2D.DashCap.Flat);

                    point = ClipPoint(mapView.MapToClient(viewablePoints[i]));
                    var tmpIndex = i;
                    // A segment is left out only when SplitInterval is non-zero and i is a
                    // recorded split index; tmpIndex holds i for the lambda. E.g. split indices
                    // {0, 5} leave out the line from point 4 to point 5.
                    if ((SplitInterval == TimeSpan.Zero) || (!Array.Exists(splitIntervalIndex, (x) => x == tmpIndex)))
                        g.DrawLine(TrackPen, prevPoint, point);
                    // The marker is drawn after the line so it covers the line's end.
                    DrawPoint(g, prevPoint);

                    prevPoint = point;
                }
                // The last point is marked too; the loop marks each segment's start only.
                DrawPoint(g, prevPoint);

                #endregion
            }

            #region Рисование текста

            if (ShowText)
            {
                // Labels use TextColor when TexColorIndepended is set; otherwise they use the
                // track Color.
                using (var textBrush = new SolidBrush(TexColorIndepended ? TextColor : Color))
                {
                    if (startOffset == -1)
                        for (int j = 0; j < viewablePoints.Length; j++)
                        {
                            DateTime dt =
                                (endTruncated && (j == viewablePoints.Length - 1))
                                ? GaldaTix.Internal.DateTimeInterval.Intersect(this.Interval, this.ViewableInterval).Maximum
                                : points[j].Time;
                            string tmpStr = dt.ToString("dd.MM.yy") + Environment.NewLine + dt.ToString("HH:mm:ss");
                            Point clientPoint = mapView.MapToClient(viewablePoints[j]);
                            DrawString(g, textBrush, tmpStr, clientPoint);
                        }
                    else
                    {
                        // Each viewable point is labelled with a time. An interpolated first or
                        // last point gets the window's start or end; the others map back into
                        // points through startOffset. E.g. with startOffset 3 and startTruncated,
                        // j = 1 reads points[3].
                        var intetsectInterval = GaldaTix.Internal.DateTimeInterval.Intersect(this.Interval, this.ViewableInterval);
                        for (int j = 0; j < viewablePoints.Length; j++)
                        {
                            DateTime dt = (startTruncated && (j == 0)) ? intetsectInterval.Minimum :
                                (endTruncated && (j == viewablePoints.Length - 1)) ? intetsectInterval.Maximum :
                                points[j + startOffset - (startTruncated ? 1 : 0)].Time;
                            // The label has two lines: the date as dd.MM.yy, then the time as
                            // HH:mm:ss.
                            string tmpStr = dt.ToString("dd.MM.yy") + Environment.NewLine + dt.ToString("HH:mm:ss");
                            Point clientPoint = mapView.MapToClient(viewablePoints[j]);
                            DrawString(g, textBrush, tmpStr, clientPoint);
                        }
                    }
                }
            }
            #endregion Рисование текста
        }

        protected virtual void OnPropertyChanging(string propertyName)
        {
            // The handler is copied to a local so it cannot become null between the check and the
            // call.
            var vh = PropertyChanging;
            if (vh != null)
                vh(this, new MapViewTrackPropertyChanging(propertyName));
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Cached state is fixed up before listeners are told, so a handler that reads the
            // track sees the new pen state or viewable points.
            switch (propertyName)
            {
                case ColorProperty:
                case WidthProperty:
                case LineCapProperty:
                    if (cachedPen != null)
                    {
                        cachedPen.Dispose();
                        cachedPen = null;
                    }
                    break;
                case ViewableIntervalProperty:
                case DetectIntervalProperty:
                case SplitIntervalProperty:
                case ThisProperty:
                    UpdateViewablePoints();
                    break;
            }
            var vh = PropertyChanged;
            if (vh != null)
                vh(this, new MapViewTrackPropertyChanged(propertyName));
        }

        // Private Methods (10) 

        private void UpdateGeoRectangle()
        {
            // With no points, the box is GeoRectangle.Empty.
            if (Count == 0)
            {
                geoRect = GeoRectangle.Empty;
                return;
            }
            // The bounds start from opposite extremes, so the first point sets all four. leftTop
            // collects the smallest Long and largest Lat, rightBottom the largest Long and
            // smallest Lat. E.g. (10, 50) and (12, 48) give leftTop (10, 50) and rightBottom (12,
            // 48).
            var leftTop = new GeoPoint(Decimal.MaxValue, Decimal.MinValue);
            var rightBottom = new GeoPoint(Decimal.MinValue, Decimal.MaxValue);
            for (int i = 0; i < points.Count; i++)
            {
                var gp = points[i].GeoPoint;
                if (gp.Long < leftTop.Long)
                    leftTop.Long = gp.Long;
                if (gp.Long > rightBottom.Long)
                    rightBottom.Long = gp.Long;
                if (gp.Lat > leftTop.Lat)
                    leftTop.Lat = gp.Lat;
                if (gp.Lat < rightBottom.Lat)
                    rightBottom.Lat = gp.Lat;
            }
            geoRect = new GeoRectangle(leftTop, rightBottom);
        }

        private void UpdateTrackLength()
        {
            // The sum starts at 0 with an empty previous point, so the first point only seeds
            // prevPoint and adds nothing.
            cachedTrackLength = 0;
            MapViewTrackPoint prevPoint = MapViewTrackPoint.Empty;
            foreach (var point in points)
            {
                // As drawn: a segment is left out only when DetectInterval is on, SplitInterval is
                // set and the time gap exceeds it.
                if (!prevPoint.IsEmpty && !(detectInterval && splitInterval != TimeSpan.Zero && (point.Time - prevPoint.Time) > splitInterval))
                    cachedTrackLength += Utils.Distance(prevPoint.GeoPoint.Lat, prevPoint.GeoPoint.Long,
                        point.GeoPoint.Lat, point.GeoPoint.Long);
                prevPoint = point;

            }
        }

        /// <summary>
        /// A recursive binary search over points[lo, lo + count) for the insert position; the list
        /// must already be sorted. An item comparing equal to mid lands at mid, before the match.
        /// With one item left, an item comparing greater or equal lands after it. CompareTo results
        /// other than 1 and -1 fall to the default branch and return mid. E.g. items 1, 3, 5 and
        /// new item 4: mid 1 gives 1, then range [1, 3) with mid 2 gives -1, then range [1, 2) with
        /// 4 &gt;= 3 returns 2.
        /// </summary>
        private int GetSortedIndex(IComparable<MapViewTrackPoint> item, int lo, int count)
        {
            if (count == 0)
                return lo;
            else if (count == 1)
                if (item.CompareTo(this[lo]) >= 0)
                    return lo + count;
                else
                    return lo;
            else
            {
                int mid = lo + (count / 2);
                switch (item.CompareTo(this[mid]))
                {
                    case 1: return GetSortedIndex(item, mid, lo + count - mid);
                    case -1: return GetSortedIndex(item, lo, mid - lo);
                    case 0:
                    default: return mid;
                }
            }
        }

        private static Color InvertColor(Color color)
        {
            // Each RGB channel is inverted to give a contrasting outline color; the alpha is the
            // given color's (the mask alone left it 0, and the outline was never seen).
            return Color.FromArgb(color.A, Color.FromArgb((Int32.MaxValue - color.ToArgb()) & 0x00ffffff));
        }

        /// <summary>
        /// Clamps each coordinate into the Int16 range; e.g. X = 40000 becomes 32767 and Y = -50000
        /// becomes -32768.
        /// </summary>
        private static Point ClipPoint(Point point)
        {
            point.X = Math.Max(point.X, Int16.MinValue);
            point.X = Math.Min(point.X, Int16.MaxValue);
            point.Y = Math.Max(point.Y, Int16.MinValue);
            point.Y = Math.Min(point.Y, Int16.MaxValue);
            return point;
        }

        private void DrawPoint(Graphics g, Point prevPoint)
        {
            // When ShowTrackPoint is on, draws a 4 by 4 white ellipse with a black outline centred
            // on the point. Inflate(2, 2) on a zero-size rectangle gives that size.
            if (showTrackPoint)
            {
                var prevPointRectangle = new Rectangle(prevPoint, Size.Empty);
                prevPointRectangle.Inflate(2, 2);
                using (var pen = new Pen(Color.Black))
                {
                    using (var brush = new SolidBrush(Color.White))
                    {
                        g.FillEllipse(brush, prevPointRectangle);
                        g.DrawEllipse(pen, prevPointRectangle);
                    }
                }
            }
        }

        private void DrawString(Graphics g, SolidBrush brush, string text, Point point)
        {

            // The text is drawn twice in the inverted color, offset by (-1, -1) and (1, 1), as an
            // outline. The real text goes last so the brush color stays in front.
            using (var outlinebrush = new SolidBrush(InvertColor(brush.Color)))
            {
                Point p = point;
                p.Offset(-1, -1);
                g.DrawString(text, this.Font, outlinebrush, p);
                p = point;
                p.Offset(1, 1);
                g.DrawString(text, this.Font, outlinebrush, p);
            }
            g.DrawString(text, Font, brush, point);
        }

        /// <summary>
        /// Interpolates linearly by time between two points. E.g. start at 0 s at (10, 50), end at
        /// 10 s at (20, 60), division at 2.5 s gives fraction 0.25 and the point (12.5, 52.5). The
        /// math runs in double and is cast back to decimal. Start and end must differ in time: a
        /// zero tick span yields a non-finite double, and the cast throws OverflowException.
        /// </summary>
        private static GeoPoint GetDivisionPoint(MapViewTrackPoint start, MapViewTrackPoint end, DateTime divisionTime)
        {
            TimeSpan fullSpan = end.Time - start.Time;
            long fullTicks = fullSpan.Ticks;
            long divisionTicks = (divisionTime - start.Time).Ticks;
            decimal delLong, delLat;
            delLong = start.GeoPoint.Long + (decimal)(divisionTicks * (double)(end.GeoPoint.Long - start.GeoPoint.Long) / fullTicks);
            delLat = start.GeoPoint.Lat + (decimal)(divisionTicks * (double)(end.GeoPoint.Lat - start.GeoPoint.Lat) / fullTicks);
            return new GeoPoint(delLong, delLat);
        }

        private void UpdateViewablePoints()
        {
            // Nothing can be projected without a map, so a detached track keeps its previous
            // arrays.
            if (mapView == null)
                return;
            #region

            List<Point> listViewablePoints = new List<Point>();

            List<int> extraSubSplitIntervalIndex = new List<int>();
            if (points.Count != 0)
            {
                // An Empty ViewableInterval means the whole track is shown.
                DateTimeInterval intersectInterval = (ViewableInterval == GaldaTix.Internal.DateTimeInterval.Empty) ? this.Interval : ViewableInterval.Intersect(this.Interval);

                startTruncated = endTruncated = false;
                startOffset = 0;
                int i;
                // Finds the first point inside the window. If i ends at Count, no point is inside
                // and both arrays end up empty.
                for (i = 0; i < points.Count; i++)
                {
                    MapViewTrackPoint point = points[i];
                    if (intersectInterval.Contains(point.Time))
                        break;
                }
                DateTime lastTime = DateTime.MaxValue;
                #region
                // The window starts between points[i - 1] and points[i]. An interpolated point at
                // the window's start goes first, and the later gap check measures from the window
                // start.
                if ((i != 0) && (i < points.Count))
                {
                    startOffset = i;
                    startTruncated = true;
                    GeoPoint windowStartPoint = GetDivisionPoint(points[i - 1], points[i], intersectInterval.Minimum);
                    listViewablePoints.Insert(0, mapView.Map.GeoPointToPoint(windowStartPoint));
                    extraSubSplitIntervalIndex.Add(0);
                    lastTime = intersectInterval.Minimum;
                }
                #endregion
                #region
                else if (i < points.Count)
                {
                    extraSubSplitIntervalIndex.Add(0);
                    lastTime = points[i].Time;
                }
                // Adds each point inside the window. With DetectInterval on, a gap longer than
                // SplitInterval records the index this point is about to get, so the segment into
                // it is not drawn. E.g. times 0, 1 and 10 minutes with SplitInterval 5 minutes
                // record the third point's index.
                while ((i < points.Count) && intersectInterval.Contains(points[i].Time))
                {
                    if ((lastTime != points[i].Time) && detectInterval)
                    {
                        if ((points[i].Time - lastTime) > splitInterval)
                            extraSubSplitIntervalIndex.Add(listViewablePoints.Count);
                    }
                    lastTime = points[i].Time;
                    listViewablePoints.Add(mapView.Map.GeoPointToPoint(points[i++].GeoPoint));
                }
                // Points remain past the window, so an interpolated point at the window's end
                // closes the visible part.
                if (i < points.Count)
                {
                    endTruncated = true;
                    GeoPoint windowEndPoint = GetDivisionPoint(points[i - 1], points[i], intersectInterval.Maximum);
                    listViewablePoints.Add(mapView.Map.GeoPointToPoint(windowEndPoint));
                }
                #endregion
            }
            #endregion
            // Both arrays are replaced together, so split indices always refer to the current
            // viewablePoints.
            this.viewablePoints = listViewablePoints.ToArray();
            this.splitIntervalIndex = extraSubSplitIntervalIndex.ToArray();
        }
        #endregion Methods
        /// <summary>
        /// Asks the attached view to repaint; does nothing when detached.
        /// </summary>
        protected void Redraw()
        {
            if (mapView != null)
                mapView.Redraw();
        }

        #region ICollection<MapViewTrackPoint> Members

        public void Add(DateTime time, GeoPoint geoPoint)
        {
            Add(new MapViewTrackPoint(time, geoPoint));
        }

        public void Add(IEnumerable<MapViewTrackPoint> listPoints)
        {
            foreach (var item in listPoints)
                Add(item);
        }

        public void Add(MapViewTrackPoint item)
        {
            // Inserts at the binary-search position so points stay sorted, then drops the length
            // cache and flags the bounding box for rebuilding.
            int index = GetSortedIndex(item, 0, Count);
            points.Insert(index, item);
            cachedTrackLength = -1;
            pointsChanged = true;
        }

        public void Clear()
        {
            // Resets the caches directly and rebuilds viewablePoints, which become empty when
            // attached.
            points.Clear();
            cachedTrackLength = -1;
            geoRect = new GeoRectangle();
            UpdateViewablePoints();
        }

        public bool Contains(MapViewTrackPoint item)
        {
            // Uses the list's lookup, which matches items by their Equals.
            return points.Contains(item);
        }

        public void CopyTo(MapViewTrackPoint[] array, int arrayIndex)
        {
            points.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return points.Count; }
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        public bool Remove(MapViewTrackPoint item)
        {
            // On success, the same caches as in Add are reset, and viewablePoints are rebuilt at
            // once.
            if (points.Remove(item))
            {
                pointsChanged = true;
                cachedTrackLength = -1;
                UpdateViewablePoints();
                return true;
            }
            else
                return false;
        }

        #endregion

        #region IEnumerable<MapViewTrackPoint> Members

        public IEnumerator<MapViewTrackPoint> GetEnumerator()
        {
            return points.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion

        #region IDisposable Members

        ~MapViewTrack()
        {
            Dispose(false);
        }
        protected virtual void Dispose(bool disposing)
        {
            // The pen and both caps are disposed only on the Dispose() path and only if a pen is
            // cached. Both paths detach from the MapView.
            if (disposing && cachedPen != null)
            {
                cachedPen.Dispose();
                cachedPen = null;
                trackLineCapStart.Dispose();
                trackLineCapStart = null;
                trackLineCapEnd.Dispose();
                trackLineCapEnd = null;
            }
            mapView = null;
        }
        public void Dispose()
        {
            Dispose(true);
            // The finalizer is suppressed since its work has already been done.
            GC.SuppressFinalize(this);
        }

        #endregion
    }


    /// <summary>
    /// Carries the property name passed to OnPropertyChanging.
    /// </summary>
    public class MapViewTrackPropertyChanging :
        System.ComponentModel.PropertyChangingEventArgs
    {
        #region Constructors (1)

        public MapViewTrackPropertyChanging(string propertyName)
            : base(propertyName)
        {
        }

        #endregion Constructors

    }
    /// <summary>
    /// Carries the property name passed to OnPropertyChanged.
    /// </summary>
    public class MapViewTrackPropertyChanged :
        System.ComponentModel.PropertyChangedEventArgs
    {
        #region Constructors (1)

        public MapViewTrackPropertyChanged(string propertyName)
            : base(propertyName)
        {
        }

        #endregion Constructors
    }
    /// <summary>
    /// Thrown by the indexer when a replacement point has a different time.
    /// </summary>
    [Serializable()]
    public class MapViewTrackBadTrackPointException :
        Exception
    {
        #region Constructors (4)

        public MapViewTrackBadTrackPointException()
            : base()
        {
        }

        public MapViewTrackBadTrackPointException(string message)
            : base(message)
        {
        }

        public MapViewTrackBadTrackPointException(string message, Exception inner)
            : base(message, inner)
        {
        }

        protected MapViewTrackBadTrackPointException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        #endregion Constructors
    }
    /// <summary>
    /// Thrown when ViewableInterval is set on a track that is not attached to a MapView.
    /// </summary>
    [Serializable()]
    public class MapViewTrackException :
        Exception
    {
        #region Constructors (4)

        public MapViewTrackException()
            : base()
        {
        }

        public MapViewTrackException(string message)
            : base(message)
        {
        }

        public MapViewTrackException(string message, Exception inner)
            : base(message, inner)
        {
        }

        protected MapViewTrackException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        #endregion Constructors
    }
}
