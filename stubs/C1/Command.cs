// Stand-in for ComponentOne C1.Win.C1Command (C1Command.2): the docking tab control (C1DockingTab,
// C1DockingTabPage, C1CommandDock) and the command holder with its commands, links and menus, as
// MainForm uses them. Written from the callers: pages added through Controls.Add are the tabs, in
// that order; a tab click or code (SelectedIndex / SelectedTab) raises the cancellable
// SelectedIndexChanging before the switch and SelectedIndexChanged after it. The command family is
// built by the designer but never shown, so it only keeps what is assigned.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1Command
{
	public enum VisualStyle { Custom, Office2007Blue }

	public enum ButtonLookFlags { Text = 1, Image = 2, TextAndImage = 3 }

	public enum TabStyleEnum { Office2007 }

	public enum HotFrameEnum { None, Flat, Raised }

	public class SelectedIndexChangingEventArgs : CancelEventArgs
	{
		public SelectedIndexChangingEventArgs(int newIndex) { NewIndex = newIndex; }

		public int NewIndex { get; private set; }
	}

	public delegate void SelectedIndexChangingEventHandler(object sender, SelectedIndexChangingEventArgs e);

	public class UIStrings
	{
		public string[] Content { get; set; }
	}

	public class TabPageCollection : IEnumerable
	{
		readonly List<C1DockingTabPage> pages;

		internal TabPageCollection(List<C1DockingTabPage> pages) { this.pages = pages; }

		public C1DockingTabPage this[int index] { get { return pages[index]; } }

		public int Count { get { return pages.Count; } }

		public IEnumerator GetEnumerator() { return pages.GetEnumerator(); }
	}

	/// <summary>One page of a C1DockingTab; its Text is the tab caption.</summary>
	public class C1DockingTabPage : Panel
	{
		public string CaptionText { get; set; }

		protected override void OnTextChanged(EventArgs e)
		{
			base.OnTextChanged(e);
			if (Parent != null) Parent.Invalidate();
		}
	}

	/// <summary>A strip of tabs along the top and the selected page below it.</summary>
	public class C1DockingTab : Control, ISupportInitialize
	{
		readonly List<C1DockingTabPage> pages = new List<C1DockingTabPage>();
		readonly List<Rectangle> tabRects = new List<Rectangle>();
		int selectedIndex = -1;

		public C1DockingTab()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
			TabPages = new TabPageCollection(pages);
			UIStrings = new UIStrings();
		}

		public event SelectedIndexChangingEventHandler SelectedIndexChanging;

		public event EventHandler SelectedIndexChanged;

		public TabPageCollection TabPages { get; private set; }

		public UIStrings UIStrings { get; private set; }

		public bool CanAutoHide { get; set; }

		public bool SelectedTabBold { get; set; }

		public int SplitterWidth { get; set; }

		/// <summary>
		/// TabLook, TabStyle, VisualStyle and VisualStyleBase, like CanAutoHide and SplitterWidth,
		/// are only stored in this stub: OnPaint always draws the same plain text tabs, while in
		/// ComponentOne these properties change the tabs' look and theme.
		/// </summary>
		public ButtonLookFlags TabLook { get; set; }

		public int TabsSpacing { get; set; }

		public TabStyleEnum TabStyle { get; set; }

		public VisualStyle VisualStyle { get; set; }

		public VisualStyle VisualStyleBase { get; set; }

		int StripHeight { get { return Font.Height + 10; } }

		public int SelectedIndex
		{
			get { return selectedIndex; }
			set
			{
				if (value == selectedIndex || value < 0 || value >= pages.Count) return;
				var e = new SelectedIndexChangingEventArgs(value);
				if (SelectedIndexChanging != null) SelectedIndexChanging(this, e);
				if (e.Cancel) return;
				ShowPage(value);
				if (SelectedIndexChanged != null) SelectedIndexChanged(this, EventArgs.Empty);
			}
		}

		public C1DockingTabPage SelectedTab
		{
			get { return selectedIndex < 0 ? null : pages[selectedIndex]; }
			set { SelectedIndex = pages.IndexOf(value); }
		}

		void ShowPage(int index)
		{
			selectedIndex = index;
			for (int i = 0; i < pages.Count; i++) pages[i].Visible = i == index;
			PerformLayout();
			Invalidate();
		}

		protected override void OnControlAdded(ControlEventArgs e)
		{
			base.OnControlAdded(e);
			var page = e.Control as C1DockingTabPage;
			if (page == null) return;
			pages.Add(page);
			page.Visible = false;
			if (selectedIndex < 0) ShowPage(0);
			PerformLayout();
			Invalidate();
		}

		protected override void OnControlRemoved(ControlEventArgs e)
		{
			base.OnControlRemoved(e);
			int i = pages.IndexOf(e.Control as C1DockingTabPage);
			if (i < 0) return;
			pages.RemoveAt(i);
			if (selectedIndex >= pages.Count || i == selectedIndex) ShowPage(pages.Count == 0 ? -1 : Math.Min(i, pages.Count - 1));
			else if (i < selectedIndex) selectedIndex--;
		}

		protected override void OnLayout(LayoutEventArgs levent)
		{
			base.OnLayout(levent);
			var r = new Rectangle(0, StripHeight, Width, Math.Max(0, Height - StripHeight));
			foreach (var p in pages) p.Bounds = r;
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			tabRects.Clear();
			int x = 2, h = StripHeight;
			for (int i = 0; i < pages.Count; i++)
			{
				bool sel = i == selectedIndex;
				using (var f = new Font(Font, sel && SelectedTabBold ? FontStyle.Bold : FontStyle.Regular))
				{
					string text = pages[i].Text ?? "";
					int w = TextRenderer.MeasureText(text, f).Width + 12;
					var r = new Rectangle(x, sel ? 1 : 3, w, h - (sel ? 1 : 3));
					tabRects.Add(r);
					using (var b = new SolidBrush(sel ? SystemColors.Window : ControlPaint.Dark(BackColor, 0.05f)))
						e.Graphics.FillRectangle(b, r);
					e.Graphics.DrawRectangle(SystemPens.ControlDark, r.X, r.Y, r.Width - 1, r.Height);
					TextRenderer.DrawText(e.Graphics, text, f, r, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
					x += w + Math.Max(0, TabsSpacing);
				}
			}
			e.Graphics.DrawLine(SystemPens.ControlDark, 0, h - 1, Width, h - 1);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			if (e.Button != MouseButtons.Left) return;
			for (int i = 0; i < tabRects.Count; i++)
				if (tabRects[i].Contains(e.Location)) { SelectedIndex = i; return; }
		}

		public void BeginInit() { }

		public void EndInit() { }
	}

	/// <summary>The dock area holding the docking tab, which fills it (and so follows the window's size).</summary>
	public class C1CommandDock : Panel, ISupportInitialize
	{
		public int Id { get; set; }

		protected override void OnControlAdded(ControlEventArgs e)
		{
			base.OnControlAdded(e);
			e.Control.Dock = DockStyle.Fill;
		}

		public void BeginInit() { }

		public void EndInit() { }
	}

	public class ClickEventArgs : EventArgs
	{
	}

	public delegate void ClickEventHandler(object sender, ClickEventArgs e);

	public class C1Command : Component
	{
		public string Name { get; set; }

		public string Text { get; set; }

		public bool Checked { get; set; }

		/// <summary>Never raised: no menu of the holder is ever shown.</summary>
		public event ClickEventHandler Click;
	}

	public class C1CommandControl : C1Command
	{
		public bool DropDown { get; set; }

		public HotFrameEnum HotFrame { get; set; }

		public bool ShowTextAsToolTip { get; set; }
	}

	public class C1CommandLink : Component
	{
		public C1Command Command { get; set; }

		public int SortOrder { get; set; }

		public string Text { get; set; }
	}

	public class CommandLinkCollection : List<C1CommandLink>
	{
	}

	public class C1CommandMenu : C1Command
	{
		public C1CommandMenu() { CommandLinks = new CommandLinkCollection(); }

		public CommandLinkCollection CommandLinks { get; private set; }

		public bool HideNonRecentLinks { get; set; }

		public bool ShowToolTips { get; set; }

		public VisualStyle VisualStyleBase { get; set; }
	}

	public class C1ContextMenu : C1CommandMenu
	{
	}

	public class CommandCollection : List<C1Command>
	{
	}

	public class C1CommandHolder : Component, ISupportInitialize
	{
		public C1CommandHolder() { Commands = new CommandCollection(); }

		public CommandCollection Commands { get; private set; }

		public Control Owner { get; set; }

		public void BeginInit() { }

		public void EndInit() { }
	}
}

namespace C1.Win.C1Command.Docking
{
	/// <summary>Only so that the namespace exists for `using C1.Win.C1Command.Docking;`.</summary>
	public static class NamespacePlaceholder
	{
	}
}
