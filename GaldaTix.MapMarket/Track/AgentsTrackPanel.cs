/*
 * A WinForms control for picking a moment between Minimum and Maximum with a track bar. A strip
 * above the bar shows hourly ticks and one work-time band per day, and a strip below shows day
 * ticks and date labels. Setting Minimum, Maximum or Step goes through SetRange, which clamps the
 * value, maps the time span onto integer track positions scaled by valueCoeff, refreshes the
 * cached pixel coordinates and moves the thumb. Moving the thumb turns the position back into a
 * time in timeline_ValueChanged, which may raise ValueChanged. Between BeginInit and EndInit,
 * recalculation and redraw are skipped, and EndInit catches up.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

using C1.Win.C1SuperTooltip;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Track
{
  /// <summary>
  /// Панель шкалы времени с ползунком.
  /// </summary>
  [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "GaldaTix")]
  public sealed class AgentsTrackPanel : UserControl, ISupportInitialize
  {
    /// <summary>
    /// OneHour is the spacing of the top-strip ticks, and OneDay gives each day's right edge in the
    /// bottom strip.
    /// </summary>
    private static readonly TimeSpan OneHour = new TimeSpan(1, 0, 0);
    private static readonly TimeSpan OneDay = new TimeSpan(1, 0, 0, 0);

    /// <summary>
    /// Sample text measured once in the constructor. Its width decides whether a day is wide enough
    /// to carry its date label.
    /// </summary>
    private const string DateTimeString = "00.00.00";
    private const string HourString = "00:00";

    /// <summary>
    /// Время минимума.
    /// </summary>
    private DateTime minTime = DateTime.MinValue;
    /// <summary>
    /// Врем максимума.
    /// </summary>
    private DateTime maxTime = DateTime.MinValue;
    /// <summary>
    /// Шаг.
    /// </summary>
    private TimeSpan stepTime = new TimeSpan(0, 0, 1);
    /// <summary>
    /// Текущее значение времени.
    /// </summary>
    private DateTime valueTime = DateTime.MinValue;

    /// <summary>
    /// Backing delegate for ValueChanged, which is raised only from timeline_ValueChanged.
    /// </summary>
    private EventHandler<EventArgs> valueChanged;

    /// <summary>
    /// Текущий коэффициент шкалы времени.
    /// </summary>
    private double valueCoeff;

    /// <summary>
    /// Режим инициализации панели.
    /// </summary>
    private bool initialization;

    /// <summary>
    /// Colour of the band holding the current value and of the current day's date. Other bands use
    /// a lighter shade of it.
    /// </summary>
    private static readonly Color HighligthColor = Color.FromArgb(35, 110, 100);
    /// <summary>
    /// A daily time-of-day range. When it is empty, no bands are drawn, Value returns the stored
    /// time as is, and every thumb move raises ValueChanged.
    /// </summary>
    private SimpleTimeRange workInterval;

    /// <summary>
    /// Set while the work-time tooltip is shown, so MouseMove does not show it again on every
    /// pixel.
    /// </summary>
    private bool visibleToolTip;
    /// <summary>
    /// True only while the Value setter pushes its time to the track bar. This makes
    /// timeline_ValueChanged redraw and raise the event even when the time is unchanged.
    /// </summary>
    private bool propertyValueChanging;
    /// <summary>
    /// Размеры подписей в пикселах.
    /// </summary>
    private readonly double sxDateTimeString;
    /// <summary>
    /// Ширина часового отрезка в пикселах.
    /// </summary>
    private double sxOneHour;
    /// <summary>
    /// Ширина рабочего интервала в пикселах.
    /// </summary>
    private double sxFullInterval;
    /// <summary>
    /// Левая координата рабочего интервала.
    /// </summary>
    private double sxMinTime;
    /// <summary>
    /// Правая координата рабочего интервала.
    /// </summary>
    private double sxMaxTime;

    private IContainer components;
    private TrackBarEx timeline;
    private Label bottomTick;
    private Label topTick;
    private Label lblValue;
    private C1SuperTooltip toolTip1;

    /// <summary>
    /// Событие изменения значения.
    /// </summary>
    public event EventHandler<EventArgs> ValueChanged
    {
      // Synchronized accessors lock on the instance while the delegate is combined or removed.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add
      {
        valueChanged += value;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove
      {
        valueChanged -= value;
      }
    }

    /// <summary>
    /// .ctor
    /// </summary>
    [SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
    public AgentsTrackPanel()
    {
      // Must run first, because the handlers and the measurement below use the labels it creates.
      InitializeComponent();

      topTick.MouseMove += new MouseEventHandler(topTick_MouseMove);
      topTick.MouseLeave += new EventHandler(topTick_MouseLeave);

      topTick.Font = Font;
      bottomTick.Font = Font;
      using (Graphics g = bottomTick.CreateGraphics())
      {
        // The result is cut to whole pixels. The field is readonly, so this is the only place it
        // is set.
        sxDateTimeString = (int)g.MeasureString(DateTimeString, Font).Width;
      }
    }

    /// <summary>
    /// Событие ухода курсора.
    /// </summary>
    private void topTick_MouseLeave(object sender, EventArgs e)
    {
      if (visibleToolTip)
        toolTip1.Hide(topTick);
      visibleToolTip = false;
    }

    /// <summary>
    /// Событие перемещения курсора в области верхней шкалы.
    /// </summary>
    private void topTick_MouseMove(object sender, MouseEventArgs e)
    {
      // Once shown, the tooltip stays until the mouse leaves the strip, even if the pointer moves
      // off the band.
      if (visibleToolTip)
        return;
      if (HitTestWorkInterval(e.Location))
      {
        string s = string.Format("Рабочее время с {0} до {1}", workInterval.First.ToStringHHMM(),
          workInterval.Last.ToStringHHMM());
        toolTip1.Show(s, topTick, e.Location);
        visibleToolTip = true;
      }
      else
      {
        toolTip1.Hide(topTick);
        visibleToolTip = false;
      }
    }

    /// <summary>
    /// Uses the same band geometry as topTick_Paint. For each day from minTime's date, it builds
    /// that day's work interval, clips it to sxMinTime..sxMaxTime and tests the point against a
    /// 15-pixel-tall rectangle.
    /// </summary>
    private bool HitTestWorkInterval(Point point)
    {
      if (!workInterval.IsEmpty)
      {
        int countDay = (int)(maxTime - minTime).TotalDays;
        // Adds one more day when either end is not at midnight, so a partial last day still gets a
        // band. For example, 1 Jan 08:00 to 2 Jan 20:00 is 1.5 days, giving countDay 1 plus
        // missDay 1, so two days.
        int missDay = maxTime.Hour == 0 && minTime.Hour == 0 && maxTime.Minute == 0 && minTime.Minute == 0
          ? 0 : 1;

        for (int i = 0; i < countDay + missDay; i++)
        {
          DateTime d1 = new DateTime(minTime.Year, minTime.Month, minTime.Day, workInterval.First.Hour,
            workInterval.First.Minute, 0);
          d1 = d1.AddDays(i);
          DateTime d2 = new DateTime(minTime.Year, minTime.Month, minTime.Day, workInterval.Last.Hour,
          workInterval.Last.Minute, 0);
          d2 = d2.AddDays(i);
          int sx1 = DateTimeToLabelX(d1);
          int sx2 = DateTimeToLabelX(d2);
          if (sx1 < sxMinTime)
            sx1 = (int)Math.Truncate(sxMinTime);
          if (sx2 > sxMaxTime)
            sx2 = (int)Math.Round(sxMaxTime);
          // If clipping leaves sx2 left of sx1, the rectangle has a negative width and matches no
          // point.
          if (Rectangle.FromLTRB(sx1, 0, sx2, 15).Contains(point))
            return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Рабочий интервал.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public SimpleTimeRange WorkInterval
    {
      get { return workInterval; }
      set
      {
        if (value == workInterval)
          return;
        workInterval = value;
        // The band positions depend on the pixel caches, so they are refreshed before repainting.
        RecalcWidths();
        Redraw();
      }
    }

    /// <summary>
    /// Минимум.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public DateTime Minimum
    {
      get { return minTime; }
      set
      {
        if (minTime == value)
          return;
        // A minimum above the maximum drags the maximum up with it, and SetRange then pulls the
        // value into the new range.
        if (value > maxTime)
          maxTime = value;
        SetRange(value, maxTime);
      }
    }

    /// <summary>
    /// Максимум.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public DateTime Maximum
    {
      get { return maxTime; }
      set
      {
        if (maxTime == value)
          return;
        // Likewise, a maximum below the minimum drags the minimum down.
        if (value < minTime)
          minTime = value;
        SetRange(minTime, value);
      }
    }

    /// <summary>
    /// Значение.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public DateTime Value
    {
      get
      {
        // Outside a non-empty work interval, only the time of day is snapped, to whichever end of
        // the interval is nearer. With 09:00–18:00 the midpoint is 13:30, so 07:00 reads as 09:00
        // and 20:00 as 18:00 on the same date. The stored valueTime is left unchanged.
        if (workInterval.IsEmpty || workInterval.Contains(new SimpleTime(valueTime)))
          return valueTime;
        SimpleTime st = new SimpleTime((int)(workInterval.Duration.TotalSeconds / 2) + workInterval.First.TotalSeconds);
        if (new SimpleTime(valueTime) <= st)
          return new DateTime(valueTime.Year, valueTime.Month, valueTime.Day, workInterval.First.Hour,
            workInterval.First.Minute, workInterval.First.Second);
        return new DateTime(valueTime.Year, valueTime.Month, valueTime.Day, workInterval.Last.Hour,
          workInterval.Last.Minute, workInterval.Last.Second);
      }
      set
      {
        // The time is clamped into the range before the track position is derived from it.
        if (value < minTime)
          value = minTime;
        if (value > maxTime)
          value = maxTime;
        valueTime = value;
        propertyValueChanging = true;
        SetValue();
        propertyValueChanging = false;
      }
    }

    /// <summary>
    /// Шаг.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public TimeSpan Step
    {
      get { return stepTime; }
      set
      {
        if (stepTime == value)
        {
          return;
        }
        // SetRange divides by the step's ticks, so a zero step is rejected.
        if (value.Ticks == 0)
        {
          throw new ArgumentException("value");
        }
        stepTime = value;
        // SetRange may replace stepTime with a value derived from the position count.
        SetRange(minTime, maxTime);
      }
    }

    /// <summary>
    /// Начать инициализацию.
    /// </summary>
    public void BeginInit()
    {
      initialization = true;
      timeline.BeginInit();
    }

    /// <summary>
    /// Закончить инициализацию.
    /// </summary>
    public void EndInit()
    {
      timeline.EndInit();
      initialization = false;
      // Pixel caches and labels were skipped during initialization, so they are brought up to date
      // here.
      RecalcWidths();
      Redraw();
    }

    /// <summary>
    /// Under Mono the size limits are not scaled with the bounds, so the scaled
    /// value label fell below the 100-pixel maximum height and was cut.
    /// </summary>
    protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
    {
      if (Type.GetType("Mono.Runtime") != null)
        MaximumSize = new Size(MaximumSize.Width, (int)Math.Round(MaximumSize.Height * factor.Height));
      base.ScaleControl(factor, specified);
    }

    /// <summary>
    /// Изменение размера.
    /// </summary>
    protected override void OnResize(EventArgs e)
    {
      base.OnResize(e);
      // Child labels and the bar follow the control's width. The pixel caches must then be
      // recomputed, because DateTimeToLabelX scales by bottomTick.Width.
      timeline.Size = new Size(Width, timeline.Size.Height);
      topTick.Size = new Size(Width, topTick.Size.Height);
      bottomTick.Size = new Size(Width, bottomTick.Height);
      lblValue.Size = new Size(Width, lblValue.Height);
      RecalcWidths();
    }

    /// <summary>
    /// Пересчет меток шкалы.
    /// </summary>
    private void RecalcWidths()
    {
      if (minTime == maxTime || IsDesignMode() || initialization)
        return;
      sxMinTime = DateTimeToLabelX(minTime);
      sxMaxTime = DateTimeToLabelX(maxTime);
      sxFullInterval = sxMaxTime - sxMinTime;
      // Gives pixels per hour. At width 300 the range maps to x 13..286, which is 273 px, so a
      // 24-hour range gives 11.375 px per hour.
      sxOneHour = sxFullInterval / (int)Math.Round((maxTime - minTime).TotalHours);
    }

    /// <summary>
    /// Перерисовать.
    /// </summary>
    private void Redraw()
    {
      if (initialization)
        return;
      // Shows the snapped Value. Update repaints each label at once instead of waiting for the
      // message loop.
      lblValue.Text = Value.ToString();
      lblValue.Invalidate();
      lblValue.Update();
      topTick.Invalidate();
      topTick.Update();
      bottomTick.Invalidate();
      bottomTick.Update();
    }

    /// <summary>
    /// Установить диапазон.
    /// </summary>
    /// <param name="minValue">Минимум.</param>
    /// <param name="maxValue">Максимум.</param>
    private void SetRange(DateTime minValue, DateTime maxValue)
    {
      // A reversed range collapses to a single point at minValue.
      if (minValue > maxValue)
        maxValue = minValue;
      minTime = minValue;
      maxTime = maxValue;
      if (valueTime < minTime)
        valueTime = minTime;
      if (valueTime > maxTime)
        valueTime = maxTime;
      // For a zero-length range, the bar is pinned at 0 and no coefficient is computed. Painting
      // and RecalcWidths both skip this case.
      if (minTime == maxTime)
      {
        timeline.Minimum = 0;
        timeline.Maximum = 0;
        timeline.Value = 0;
      }
      else
      {
        valueCoeff = (maxTime.Ticks - minTime.Ticks) / stepTime.Ticks;
        // TrackBar.Maximum is an int, so the position count is capped there.
        valueCoeff = Math.Min(int.MaxValue, valueCoeff);
        stepTime = new TimeSpan((long)((maxTime.Ticks - minTime.Ticks) / valueCoeff));
        timeline.Minimum = 0;
        timeline.Maximum = (int)valueCoeff;
        // Because the step was just derived from valueCoeff, this works out to about one position
        // per small change (a hair under one, so it is rounded, not cut to none).
        timeline.SmallChange = (int)Math.Round(stepTime.Ticks * valueCoeff / (maxTime.Ticks - minTime.Ticks));
        timeline.LargeChange = timeline.SmallChange;
        RecalcWidths();
        SetValue();
      }
    }

    /// <summary>
    /// Установить значение.
    /// </summary>
    private void SetValue()
    {
      // Maps the time proportionally onto 0..valueCoeff, truncating. For example, 6 h in a 24 h
      // range with 86400 positions gives 21600.
      if (minTime != maxTime)
        timeline.Value = (int)(valueCoeff * (valueTime.Ticks - minTime.Ticks) / (maxTime.Ticks - minTime.Ticks));
      // In design mode or during initialization, the thumb still moves but nothing is redrawn.
      if (IsDesignMode() || initialization)
        return;
      Redraw();
    }

    /// <summary>
    /// Координата X метки для момента времени.
    /// </summary>
    private int DateTimeToLabelX(DateTime dt)
    {
      // First quantizes the time to a track position, then spreads positions over Width-27 pixels
      // starting at 13. At width 300 with 86400 positions, 12:00 gives v 43200, then 13 +
      // Round(136.5). Round uses banker's rounding, so that is 136, giving x 149. Times outside
      // the range fall outside 13..286.
      double v = (int)(valueCoeff * (dt.Ticks - minTime.Ticks) / (maxTime.Ticks - minTime.Ticks));
      return 13 + (int)Math.Round(v * (bottomTick.Width - 27) / timeline.Maximum);
    }

    private int TimeSpanToWidth(TimeSpan span)
    {
      // The width of a span laid from minTime, with the same quantization as the labels.
      return DateTimeToLabelX(minTime + span) - DateTimeToLabelX(minTime);
    }

    /// <summary>
    /// Перерисовка шкалы.
    /// </summary>
    private void topTick_Paint(object sender, PaintEventArgs e)
    {
      if (IsDesignMode() || initialization)
        return;
      if (timeline.Maximum == 0 || minTime == maxTime)
        return;
      // вертикальные пометки
      if (Math.Round(sxOneHour) >= 3)
      // проверка ширины и вывод вертикальных дел
      {
        // Ticks start at midnight of minTime's date and step hourly, and only those at or after
        // minTime are drawn. All hour ticks are skipped when an hour rounds to fewer than 3 px.
        DateTime dt = minTime;
        dt = new DateTime(dt.Year, dt.Month, dt.Day);
        while (dt < maxTime)
        {
          if (dt >= minTime)
          {
            int sx = DateTimeToLabelX(dt);
            using (SolidBrush foreBrush = new SolidBrush(ForeColor))
              e.Graphics.FillRectangle(foreBrush, new Rectangle(sx, topTick.Height - 5, 1, 5));
          }
          dt += OneHour;
        }
      }

      if (workInterval.IsEmpty)
        return;
      // Same per-day loop and clipping as HitTestWorkInterval, so hit testing matches what is
      // drawn.
      int countDay = (int)(maxTime - minTime).TotalDays;
      int missDay = maxTime.Hour == 0 && minTime.Hour == 0 && maxTime.Minute == 0 && minTime.Minute == 0
        ? 0 : 1;

      for (int i = 0; i < countDay + missDay; i++)
      {
        DateTime d1 = new DateTime(minTime.Year, minTime.Month, minTime.Day, workInterval.First.Hour,
          workInterval.First.Minute, 0);
        d1 = d1.AddDays(i);
        DateTime d2 = new DateTime(minTime.Year, minTime.Month, minTime.Day, workInterval.Last.Hour,
          workInterval.Last.Minute, 0);
        d2 = d2.AddDays(i);
        int sx1 = DateTimeToLabelX(d1);
        int sx2 = DateTimeToLabelX(d2);
        if (sx1 < sxMinTime)
          sx1 = (int)Math.Truncate(sxMinTime);
        if (sx2 > sxMaxTime)
          sx2 = (int)Math.Round(sxMaxTime);

        // A day's band is in full colour when valueTime, including its date, lies within that
        // day's interval. Otherwise it is lightened by 0.3.
        bool inside = valueTime >= d1 && valueTime <= d2;
        using (SolidBrush backBrush = new SolidBrush(inside ? HighligthColor :
          Utils.Lighter(HighligthColor, 0.3f)))
          e.Graphics.FillRectangle(backBrush, Rectangle.FromLTRB(sx1, 0, sx2, 15));
      }
    }

    /// <summary>
    /// For each day, draws a 5-pixel tick at the day's start. When the day spans at least the
    /// measured label width, it also draws the date centred in the day, highlighted for the day
    /// holding valueTime.
    /// </summary>
    private void bottomTick_Paint(object sender, PaintEventArgs e)
    {
      if (IsDesignMode() || initialization)
        return;
      if (timeline.Maximum == 0 || minTime == maxTime)
        return;
      // горизонтальные пометки
      // количество дней
      int countDay = (int)(maxTime - minTime).TotalDays;
      int missDay = maxTime.Hour == 0 && minTime.Hour == 0 && maxTime.Minute == 0 && minTime.Minute == 0
        ? 0 : 1;
      for (int i = 0; i < countDay + missDay; i++)
      {
        // Days are counted from minTime itself, not from midnight. When minTime is not at
        // midnight, each tick and label starts at minTime's time of day.
        DateTime dt = minTime.AddDays(i);
        DateTime dayEnd = dt.Add(OneDay);
        int dayStartX = DateTimeToLabelX(dt), dayEndX = DateTimeToLabelX(dayEnd);
        if (dayEndX - dayStartX >= sxDateTimeString)
        {
          Color labelColor = valueTime.Day == dt.Day && valueTime.Month == dt.Month && valueTime.Year == dt.Year
            ? HighligthColor : this.ForeColor;
          // Centres the label in the day. A day from x 13 to 149 with a 40-px label starts the
          // text at 13 + 68 - 20 = 61.
          int labelX = (int)(dayStartX + (dayEndX - dayStartX) / 2 - sxDateTimeString / 2);
          using (SolidBrush foreBrush = new SolidBrush(labelColor))
            e.Graphics.DrawString(dt.ToString("dd.MM.yy"), Font, foreBrush, labelX, 5);
        }
        // вертикальные пометки
        using (SolidBrush foreBrush = new SolidBrush(ForeColor))
          e.Graphics.FillRectangle(foreBrush, new Rectangle(dayStartX, 0, 1, 5));
      }
    }

    private void timeline_ValueChanged(object sender, EventArgs e)
    {
      if (IsDesignMode() || initialization)
        return;
      // Inverse of SetValue: position times (range / valueCoeff). For example, 21600 of 86400 over
      // 24 h gives minTime + 6 h.
      DateTime val = new DateTime((long)(minTime.Ticks + timeline.Value *
          ((maxTime.Ticks - minTime.Ticks) / valueCoeff)));

      // An unchanged time is ignored unless the Value setter caused the move.
      if (val == valueTime && !propertyValueChanging)
        return;
      valueTime = val;
      Redraw();
      bool raise = true;
      // Redraw happens anyway. With a work interval set, though, the event is raised only when the
      // new time of day lies inside it.
      if (workInterval != SimpleTimeRange.Empty)
      {
        raise = workInterval.Contains(new SimpleTime(valueTime));
      }
      if (valueChanged != null)
        if (raise)
          valueChanged(this, EventArgs.Empty);
    }

    /// <summary>
    /// When sited, the site's DesignMode answers. Otherwise it walks the call stack from frame 4 to
    /// the second-last frame, looking for a method declared on a type that implements
    /// IDesignerHost. This runs on every paint and every thumb move.
    /// </summary>
    private bool IsDesignMode()
    {
      if (Site != null)
        return Site.DesignMode;
      StackTrace st = new StackTrace();
      int endFrame = st.FrameCount - 1, startFrame = 4;

      for (int i = startFrame; i < endFrame; i++)
      {
        Type t = st.GetFrame(i).GetMethod().DeclaringType;
        if (typeof(System.ComponentModel.Design.IDesignerHost).IsAssignableFrom(t))
          return true;
      }
      return false;
    }

    protected override void Dispose(bool disposing)
    {
      // components owns the tooltip, so disposing it releases the tooltip as well.
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// Stacks the children vertically: topTick at y 2, timeline at 26, bottomTick at 54 and
    /// lblValue at 84. MinimumSize and MaximumSize fix the height at 100 while the width stays
    /// free.
    /// </summary>
    private void InitializeComponent()
    {
      components = new Container();
      bottomTick = new Label();
      topTick = new Label();
      lblValue = new Label();
      toolTip1 = new C1SuperTooltip(components);
      timeline = new TrackBarEx();
      ((ISupportInitialize)timeline).BeginInit();
      SuspendLayout();
      //
      // bottomTick
      //
      bottomTick.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      bottomTick.BackColor = Color.FromArgb(192, 220, 192);
      bottomTick.Location = new Point(0, 54);
      bottomTick.Name = "bottomTick";
      bottomTick.Size = new Size(300, 23);
      bottomTick.TabIndex = 1;
      bottomTick.Paint += new PaintEventHandler(bottomTick_Paint);
      //
      // topTick
      //
      topTick.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      topTick.BackColor = Color.FromArgb(192, 220, 192);
      topTick.Location = new Point(0, 2);
      topTick.Name = "topTick";
      topTick.Size = new Size(300, 23);
      topTick.TabIndex = 1;
      topTick.Paint += new PaintEventHandler(topTick_Paint);
      //
      // lblValue
      //
      lblValue.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      lblValue.BackColor = Color.FromArgb(192, 220, 192);
      lblValue.Location = new Point(0, 84);
      lblValue.Name = "lblValue";
      lblValue.Size = new Size(300, 16);
      lblValue.TabIndex = 2;
      lblValue.TextAlign = ContentAlignment.MiddleCenter;
      //
      // toolTip1
      //
      toolTip1.AutoPopDelay = 1000;
      toolTip1.BackgroundGradient = BackgroundGradient.None;
      toolTip1.Font = new Font("Tahoma", 8f);
      toolTip1.IsBalloon = true;
      toolTip1.RoundedCorners = true;
      //
      // timeline
      //
      timeline.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      timeline.AutoSize = false;
      timeline.LargeChange = 1;
      timeline.Location = new Point(0, 26);
      timeline.Name = "timeline";
      timeline.Size = new Size(300, 42);
      timeline.TabIndex = 0;
      timeline.TickStyle = TickStyle.None;
      timeline.Value = 5;
      timeline.ValueChanged += new EventHandler(timeline_ValueChanged);
      //
      // AgentsTrackPanel
      //
      AutoScaleDimensions = new SizeF(6f, 13f);
      AutoScaleMode = AutoScaleMode.Font;
      BackColor = Color.FromArgb(192, 220, 192);
      Controls.Add(lblValue);
      Controls.Add(topTick);
      Controls.Add(bottomTick);
      Controls.Add(timeline);
      MaximumSize = new Size(0, 100);
      MinimumSize = new Size(300, 100);
      Name = "AgentsTrackPanel";
      Size = new Size(300, 100);
      ((ISupportInitialize)timeline).EndInit();
      ResumeLayout(false);
    }
  } // class AgentsTrackPanel
} // namespace GaldaTix.MapMarket.Track
