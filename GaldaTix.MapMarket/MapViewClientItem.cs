/*
 * Represents a client on the map that draws itself as a pie of agent colours inside an outlined
 * circle, or falls back to the base drawing. DrawCore picks the drawing from the draw mode and the
 * DataType. The agent and schedule-agent data objects are created with the item and are never
 * replaced, so callers fill them in place before the item is drawn. Changing DataType raises the
 * base item's changing and changed notices around the assignment.
 */
namespace GaldaTix.MapMarket
{
  using System.Drawing;
  using GaldaTix.Controls.MapView;

  public class MapViewClientItem : MapViewWorkItem
  {
    private MapViewClientDataType dataType;
    /// <summary>
    /// Readonly and exposed only by reference, so callers change its contents and never swap the
    /// object.
    /// </summary>
    private readonly MapViewClientItemAgentData agentData = new MapViewClientItemAgentData();
    private readonly MapViewClientItemScheduleAgentData scheduleAgentData = new MapViewClientItemScheduleAgentData();

    public MapViewClientItem(
      GeoPoint longLat,
      int id,
      string text,
      MapViewClientItemCommonPropertiesProxy propProxy,
      int filter )
      : base( longLat, id, text, propProxy, filter )
    {
    }

    public MapViewClientDataType DataType
    {
      get
      {
        return dataType;
      }
      set
      {
        // The changing notice comes before the field is written and the changed notice after it,
        // even when the new value equals the old one.
        RaiseItemPropertyChangingEvent();
        dataType = value;
        RaiseItemPropertyChangeEvent();
      }
    }

    public MapViewClientItemAgentData AgentData
    {
      get
      {
        return agentData;
      }
    }

    public MapViewClientItemScheduleAgentData ScheduleAgentData
    {
      get
      {
        return scheduleAgentData;
      }
    }

    /// <summary>
    /// Cross-and-text mode and data types other than Agent and ScheduleAgent fall back to the base
    /// drawing.
    /// </summary>
    protected override void DrawCore(
      Graphics g,
      Point point,
      Pen pen,
      Brush brush )
    {
      bool baseDraw = false;

      // Cross-and-text mode takes precedence over the data type, so agent pies are drawn only in
      // other modes.
      if ( DrawMode == MapViewClientItemDrawMode.CrossAndText )
        baseDraw = true;
      else
      {
        switch ( dataType )
        {
          case MapViewClientDataType.Agent:
            DrawAgentData( g, point, pen );
            break;
          case MapViewClientDataType.ScheduleAgent:
            DrawScheduleAgentData( g, point, pen );
            break;
          default:
            baseDraw = true;
            break;
        }
      }

      if ( baseDraw )
        base.DrawCore( g, point, pen, brush );
    }

    private void DrawAgentData(
      Graphics g,
      Point point,
      Pen pen )
    {
      // Slices and outline share one rectangle that starts at the item point and has the item's
      // select size.
      Rectangle bounds = new Rectangle( point, SelectSize );
      if ( AgentData.AgentCount != 0 )
      {
        // Each colour gets an equal slice, for example 3 agents give 120 degrees each, starting at
        // 0, 120 and 240; with no agents the fill is skipped and only the outline is drawn.
        float sweepAngle = 360f / AgentData.AgentCount;
        float startAngle = 0f;
        foreach ( var agentColor in AgentData.AgentsColor )
        {
          // One brush per slice, disposed as soon as that slice is filled.
          using ( var brush = new SolidBrush( Color.FromArgb( agentColor ) ) )
            g.FillPie( brush, bounds, startAngle, sweepAngle );
          startAngle += sweepAngle;
        }
      }
      // Drawn after the fills so the outline sits on top of the slices.
      g.DrawEllipse( pen, bounds );
    }
    private void DrawScheduleAgentData(
      Graphics g,
      Point point,
      Pen pen )
    {
      Rectangle bounds = new Rectangle( point, SelectSize );
      if ( ScheduleAgentData.AgentCount != 0 )
      {
        // Slice size comes from the current agent's week-day count, for example 5 days give 72
        // degrees each, while the guard above checks the agent count.
        float sweepAngle = 360f / ScheduleAgentData.CurrentAgentWeekDaysCount;
        float startAngle = 0f;
        foreach ( var agentColor in ScheduleAgentData.CurrentAgentColors )
        {
          // Each colour goes through its ARGB value into a new Color before the brush is made.
          using ( var brush = new SolidBrush( Color.FromArgb( agentColor.ToArgb() ) ) )
            g.FillPie( brush, bounds, startAngle, sweepAngle );
          startAngle += sweepAngle;
        }
      }
      g.DrawEllipse( pen, bounds );
    }
  }
}
