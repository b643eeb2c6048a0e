/*
 * Handles mouse, drawing and menu events for the agent visit schedule grids, where the weekday
 * grid nests client rows under weekday nodes. Right-clicking a weekday can start visit sequence
 * mode or remove that day from every job under it. Double-clicks recolour a weekday or open the
 * visit time editor for a client. Clicks on client rows scroll the map to the client and show its
 * tooltip. The refresh button reloads agents and schedule jobs.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;
using System.Windows.Forms;

using C1.Win.C1FlexGrid;
using C1.Win.C1Command;
using C1.Win.C1SuperTooltip;

using GaldaTix.Controls;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Market;

namespace GaldaTix.MapMarket {
  public partial class MainForm : Form {

    private void ScheduleAgentsShowContextMenuForWeekday(Row hitRow, Node hitNode, MouseEventArgs e) {
      // A weekday node with no client rows gets no menu.
      if (0 == GetSWNodeRowCount(hitNode)) return;
      // The menu items only set these flags, which are read after ShowContextMenu returns, so that
      // call has to return only once the menu has closed.
      bool isStartSequenceMode = false;
      bool isDelete = false;
      ToolStripItem[] items = new ToolStripItem[] {
        new ToolStripMenuItem("Задать очередность посещений", null, delegate(object ss, EventArgs ee) { isStartSequenceMode = true; }),
        new ToolStripSeparator(),
        new ToolStripMenuItem("Удалить все посещения", null, delegate(object ss, EventArgs ee) { isDelete = true; })
      };
      ShowContextMenu(grdScheduleWeekdays, e.Location, items);
      // Sequence mode wins and ends the handler before any deletion is considered.
      if (isStartSequenceMode) {
        StartScheduleSequenceMode(hitNode);
        return;
      }
      if (!isDelete) return;
      string dayName = (string)hitRow["День недели"];
      // Answering No leaves every job untouched.
      if (AskBox.ShowYesNo(false, "Удалить все посещения из '{0}'?", dayName) == DialogResult.No) return;
      // The day is taken off each job one by one, and the list is refreshed once after the loop.
      foreach (Row row in GetSWNodeRows(hitNode)) {
        // Each client row under a weekday node carries its AgentScheduleJob in UserData.
        AgentScheduleJob job = (AgentScheduleJob)row.UserData;
        RemoveWeekDaysFromScheduleJob(job, new[] { dayName });
      }
      RefreshAgentsScheduleJobs(true);
    }

    private void ScheduleAgentsShowToolTipClient(HitTestInfo hitTest) {
      // Only cells of client-level rows show a tooltip. Weekday rows and non-cell hits are
      // ignored.
      if (hitTest.Type != HitTestTypeEnum.Cell || grdScheduleWeekdays.Rows[hitTest.Row].Node.Level != SWLevel.Client) return;
      AgentScheduleJob job = (AgentScheduleJob)grdScheduleWeekdays.Rows[hitTest.Row].UserData;
      MapViewClientItem item = GetClientItemById(job.КодПартнера);
      // A client with no item on the map gets no tooltip and no scrolling.
      if (item == null) return;
      mapView.EnsureVisible(item);
      ShowTabPageAgentsScheduleOfVisitsToolTip(item);
    }

    private void grdScheduleWeekdays_MouseDoubleClick(object sender, MouseEventArgs e) {
      if (e.Button != MouseButtons.Left) return;
      HitTestInfo hitTest = grdScheduleWeekdays.HitTest(e.X, e.Y);
      int dayColIndex = grdScheduleWeekdays.Cols["День недели"].Index;
      // Rows without a node are rejected here, before Level is read below.
      if (hitTest.Type != HitTestTypeEnum.Cell || grdScheduleWeekdays.Rows[hitTest.Row].Node == null) return;
      // Only the day name cell of a weekday row opens the colour dialog.
      if (grdScheduleWeekdays.Rows[hitTest.Row].Node.Level == SWLevel.Weekday && hitTest.Column == dayColIndex) {
        sttMapItem.Hide();
        using (ColorDialogEx colorDialog = new ColorDialogEx()) {
          string dayName = (string)grdScheduleWeekdays[hitTest.Row, hitTest.Column];
          colorDialog.Title = String.Format("Выберете цвет для '{0}'", dayName);
          colorDialog.Color = WeekDay.GetWeekDayColor(dayName);
          // Cancelling keeps the old colour.
          if (colorDialog.ShowDialog(this) != DialogResult.OK) return;
          WeekDay.SetWeekDayColor(dayName, colorDialog.Color);
          // Both the cell and the map are repainted, since the new colour is drawn in each.
          grdScheduleWeekdays.Invalidate(hitTest.Row, hitTest.Column);
          mapView.Invalidate();
        }
      }
      else if (grdScheduleWeekdays.Rows[hitTest.Row].Node.Level == SWLevel.Client && hitTest.Column == grdScheduleWeekdays.Cols["Время"].Index) {
        sttMapItem.Hide();
        // A client row's day comes from its parent weekday node's day cell.
        string dayName = (string)grdScheduleWeekdays.Rows[hitTest.Row].Node.GetNode(NodeTypeEnum.Parent).Row["День недели"];
        visitTimeEditor.StartEdit(hitTest.Row, hitTest.Column, dayName);
      }
    }

    private void grdScheduleWeekdays_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e) {
      // Any exception is swallowed before Handled is set, so the grid then draws the cell itself.
      try {
        int dayColIndex = grdScheduleWeekdays.Cols["День недели"].Index;
        // Only non-empty day name cells of weekday rows below the fixed rows get the swatch. All
        // others keep default drawing.
        if (grdScheduleWeekdays.Rows[e.Row].Node == null || grdScheduleWeekdays.Rows[e.Row].Node.Level != SWLevel.Weekday || 
            e.Col != dayColIndex || e.Row < grdScheduleWeekdays.Rows.Fixed || String.IsNullOrEmpty(e.Text)) return;
        Color col1 = WeekDay.GetWeekDayColor(e.Text);
        Rectangle rect = e.Bounds;
        // The swatch sits at a fixed x of 110 and is 20 pixels wide, spanning the cell's height.
        // Content is drawn after it, so the text stays on top.
        rect.X = 110;
        rect.Width = 20;
        e.DrawCell(DrawCellFlags.Background);
        e.DrawCell(DrawCellFlags.Border);
        using (SolidBrush brush1 = new SolidBrush(col1)) e.Graphics.FillRectangle(brush1, rect);
        e.DrawCell(DrawCellFlags.Content);
        e.Handled = true;
      }
      catch (Exception) {
      }
    }

    private void grdScheduleAgentClients_MouseClick(object sender, MouseEventArgs e) {
      if (e.Button != MouseButtons.Left) return;
      HitTestInfo hitTest = grdScheduleAgentClients.HitTest(e.X, e.Y);
      // Header rows are ignored, and so is a hit outside any row: its row of -1 is below
      // Rows.Fixed.
      if (hitTest.Row < grdScheduleAgentClients.Rows.Fixed) return;
      // The partner code column holds the client id as an int.
      int clientId = (int)grdScheduleAgentClients[hitTest.Row, "Код партнера"];
      MapViewClientItem item = GetClientItemById(clientId);
      if (item == null) return;
      mapView.EnsureVisible(item);
      ShowTabPageAgentsScheduleOfVisitsToolTip(item);
    }

    private void btnRefreshScheduleAgents_Click(object sender, EventArgs e) {
      _agentByUserTable.Refresh();
      // Mono's combo box does not follow its list's position after the reload.
      cbxScheduleAgents.SelectedIndex = cbxScheduleAgents.BindingContext[_agentByUserTable].Position;
      // Clients no longer listed for any agent are hidden too.
      SetScheduleAgentsMapViewClientVisibility(false);
      RefreshAgentsScheduleJobs(false);
    }

    protected override void Dispose(bool disposing) {
      // Only managed disposal releases the designer's components. The base form is disposed in
      // both cases.
      if (disposing && (components != null)) {
        components.Dispose();
      }
      base.Dispose(disposing);
    }
  }
}
