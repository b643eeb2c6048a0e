// Stand-in for ComponentOne's C1FlexGrid (C1.Win.C1FlexGrid), written from the callers in this
// repository: enums, event arguments, delegates, cell ranges, hit-test results, cell styles and
// the tree settings that the grid control in FlexGrid.cs uses.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid.Util.BaseControls
{
	/// <summary>Border of the grid control as a whole.</summary>
	public enum BorderStyleEnum { None, FixedSingle, Fixed3D, XpThemes }
}

namespace C1.Win.C1FlexGrid
{
	public enum AllowDraggingEnum { None, Columns, Rows, Both }
	public enum AllowMergingEnum { None, Nodes }
	public enum AllowResizingEnum { None, Columns, Rows, Both }
	public enum AllowSortingEnum { None, SingleColumn }
	public enum AggregateEnum { None, Clear, Sum }
	/// <summary>Border of a cell style.</summary>
	public enum BorderStyleEnum { None, Flat, Raised, Inset }
	public enum CellStyleEnum { Normal, Fixed, Highlight, Focus, EmptyArea, GrandTotal, Disabled }
	[Flags] public enum DrawCellFlags { Background = 1, Border = 2, Content = 4, All = 7 }
	public enum DrawModeEnum { Normal, OwnerDraw }
	public enum DropModeEnum { None, Manual }
	[Flags] public enum EditFlags { None = 0 }
	public enum FocusRectEnum { None, Solid, Raised }
	public enum HitTestTypeEnum { None, Cell, ColumnHeader, RowHeader, OutlineTree }
	public enum NodeTypeEnum { Parent, FirstChild, LastChild }
	[Flags] public enum ScrollFlags { None = 0, AlwaysVisible = 1 }
	public enum SelectionModeEnum { Cell, CellRange, Row, RowRange, Column, ListBox }
	public enum ShowThemedHeadersEnum { Rows }
	[Flags] public enum StyleElementFlags { None = 0, All = -1 }
	public enum SubtotalPositionEnum { AboveData, BelowData }
	public enum TextAlignEnum
	{
		LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom,
		RightTop, RightCenter, RightBottom, GeneralTop, GeneralCenter, GeneralBottom
	}
	public enum TextEffectEnum { Flat, Raised, Inset }
	/// <summary>Lines = tree lines, Symbols = +/- buttons.</summary>
	[Flags] public enum TreeStyleFlags { None = 0, Lines = 1, Symbols = 2, Simple = 3, Complete = 7 }

	public delegate void RowColEventHandler(object sender, RowColEventArgs e);
	public delegate void RangeEventHandler(object sender, RangeEventArgs e);
	public delegate void SortColEventHandler(object sender, SortColEventArgs e);
	public delegate void DragRowColEventHandler(object sender, DragRowColEventArgs e);
	public delegate void BeforeMouseDownEventHandler(object sender, BeforeMouseDownEventArgs e);
	public delegate void OwnerDrawCellEventHandler(object sender, OwnerDrawCellEventArgs e);

	public class RowColEventArgs : EventArgs
	{
		public RowColEventArgs(int row, int col) { Row = row; Col = col; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public bool Cancel { get; set; }
	}

	public class RangeEventArgs : EventArgs
	{
		public RangeEventArgs(CellRange newRange) { NewRange = newRange; }
		public CellRange NewRange { get; private set; }
		public bool Cancel { get; set; }
	}

	public class SortColEventArgs : EventArgs
	{
		public SortColEventArgs(int col, ListSortDirection order) { Col = col; Order = order; }
		public int Col { get; private set; }
		public ListSortDirection Order { get; private set; }
		public bool Cancel { get; set; }
	}

	public class DragRowColEventArgs : EventArgs
	{
		public DragRowColEventArgs(int row, int col) { Row = row; Col = col; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public bool Cancel { get; set; }
	}

	public class BeforeMouseDownEventArgs : EventArgs
	{
		public BeforeMouseDownEventArgs(MouseButtons button, int clicks, int x, int y, int delta)
		{
			Button = button; Clicks = clicks; X = x; Y = y; Delta = delta;
		}
		public MouseButtons Button { get; private set; }
		public int Clicks { get; private set; }
		public int X { get; private set; }
		public int Y { get; private set; }
		public int Delta { get; private set; }
		public bool Cancel { get; set; }
	}

	/// <summary>One cell being painted. DrawCell paints the grid's own parts of it and marks the
	/// cell handled, so the grid does not paint its default content over what the handler drew.</summary>
	public class OwnerDrawCellEventArgs : EventArgs
	{
		readonly C1FlexGrid grid;
		internal bool IsCheckBox;
		internal bool Checked;

		public OwnerDrawCellEventArgs(C1FlexGrid grid, Graphics graphics, int row, int col, CellStyle style, Rectangle bounds, string text, Image image)
		{
			this.grid = grid;
			Graphics = graphics; Row = row; Col = col; Style = style; Bounds = bounds; Text = text; Image = image;
		}
		public Graphics Graphics { get; private set; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public CellStyle Style { get; set; }
		public Rectangle Bounds { get; private set; }
		public string Text { get; set; }
		public Image Image { get; set; }
		public bool Handled { get; set; }
		/// <summary>The grid measures cells without owner draw, so this is always false.</summary>
		public bool Measuring { get { return false; } }

		public void DrawCell() { DrawCell(DrawCellFlags.All); }
		public void DrawCell(DrawCellFlags flags)
		{
			grid.DrawCellParts(this, flags);
			Handled = true;
		}
	}

	/// <summary>r1/c1 is the anchor (cursor), r2/c2 the other corner.</summary>
	public struct CellRange
	{
		public int r1, c1, r2, c2;
		internal CellRange(int r1, int c1, int r2, int c2) { this.r1 = r1; this.c1 = c1; this.r2 = r2; this.c2 = c2; }
		public int TopRow { get { return Math.Min(r1, r2); } }
		public int BottomRow { get { return Math.Max(r1, r2); } }
		internal bool Same(CellRange o) { return r1 == o.r1 && c1 == o.c1 && r2 == o.r2 && c2 == o.c2; }
	}

	public struct HitTestInfo
	{
		internal HitTestInfo(int row, int col, HitTestTypeEnum type, Point pt) { Row = row; Column = col; Type = type; Point = pt; }
		public int Row { get; private set; }
		public int Column { get; private set; }
		public HitTestTypeEnum Type { get; private set; }
		public Point Point { get; private set; }
	}

	public class GridTree
	{
		readonly C1FlexGrid grid;
		int column = -1, indent = 16;
		TreeStyleFlags style = TreeStyleFlags.Complete;
		internal GridTree(C1FlexGrid grid) { this.grid = grid; LineColor = SystemColors.ControlDark; }
		/// <summary>Column that shows the outline (-1 = none).</summary>
		public int Column { get { return column; } set { column = value; grid.InvalidateLayout(); } }
		public int Indent { get { return indent; } set { indent = value; grid.InvalidateLayout(); } }
		public TreeStyleFlags Style { get { return style; } set { style = value; grid.Invalidate(); } }
		public Color LineColor { get; set; }
	}

	public class CellBorder
	{
		readonly CellStyle owner;
		internal BorderStyleEnum? style;
		internal Color? color;
		internal CellBorder(CellStyle owner) { this.owner = owner; }
		public BorderStyleEnum Style
		{
			get { return style ?? (owner.Parent != null ? owner.Parent.Border.Style : BorderStyleEnum.Flat); }
			set { style = value; owner.Changed(); }
		}
		public Color Color
		{
			get { return color ?? (owner.Parent != null ? owner.Parent.Border.Color : SystemColors.ControlDark); }
			set { color = value; owner.Changed(); }
		}
	}

	/// <summary>A cell style: every element not set on it comes from the style it is based on.</summary>
	public class CellStyle
	{
		internal CellStyle Parent;
		internal C1FlexGrid Grid;
		Color? backColor, foreColor;
		Font font;
		TextAlignEnum? textAlign;
		TextEffectEnum? textEffect;
		Type dataType;
		bool dataTypeSet;

		internal CellStyle(C1FlexGrid grid, string name, CellStyle parent)
		{
			Grid = grid; Name = name; Parent = parent; Border = new CellBorder(this);
		}

		public string Name { get; private set; }
		public CellBorder Border { get; private set; }

		public Color BackColor
		{
			get { return backColor ?? (Parent != null ? Parent.BackColor : SystemColors.Window); }
			set { backColor = value; Changed(); }
		}
		public Color ForeColor
		{
			get { return foreColor ?? (Parent != null ? Parent.ForeColor : (Grid != null ? Grid.ForeColor : SystemColors.WindowText)); }
			set { foreColor = value; Changed(); }
		}
		public Font Font
		{
			get { return font ?? (Parent != null ? Parent.Font : (Grid != null ? Grid.Font : Control.DefaultFont)); }
			set { font = value; Changed(); }
		}
		public TextAlignEnum TextAlign
		{
			get { return textAlign ?? (Parent != null ? Parent.TextAlign : TextAlignEnum.GeneralCenter); }
			set { textAlign = value; Changed(); }
		}
		public TextEffectEnum TextEffect
		{
			get { return textEffect ?? (Parent != null ? Parent.TextEffect : TextEffectEnum.Flat); }
			set { textEffect = value; Changed(); }
		}
		/// <summary>Type that values entered in cells of this style are converted to.</summary>
		public Type DataType
		{
			get { return dataTypeSet ? dataType : (Parent != null ? Parent.DataType : null); }
			set { dataType = value; dataTypeSet = true; }
		}
		internal bool HasDataType { get { return dataTypeSet || (Parent != null && Parent.HasDataType); } }

		public void Clear(StyleElementFlags flags)
		{
			// Any flags value other than None clears every element here, DataType and the border
			// included, whereas C1FlexGrid clears only the elements named by the flags.
			if (flags == StyleElementFlags.None)
				return;
			backColor = foreColor = null; font = null; textAlign = null; textEffect = null;
			dataType = null; dataTypeSet = false; Border.style = null; Border.color = null;
			Changed();
		}

		internal void Changed() { if (Grid != null) Grid.Invalidate(); }

		/// <summary>Sets one element from a StyleInfo/ColumnInfo "Key:Value" pair.</summary>
		internal void ParseElement(string key, string value)
		{
			try
			{
				// Only these five keys are read here; other StyleInfo elements that C1FlexGrid
				// reads, such as Border, Margins or Format, are skipped without error, so cells of
				// the style keep the values they inherit for those.
				switch (key)
				{
					case "BackColor": BackColor = ParseColor(value); break;
					case "ForeColor": ForeColor = ParseColor(value); break;
					case "TextAlign": TextAlign = (TextAlignEnum)Enum.Parse(typeof(TextAlignEnum), value, true); break;
					case "TextEffect": TextEffect = (TextEffectEnum)Enum.Parse(typeof(TextEffectEnum), value, true); break;
					case "Font": Font = (Font)new FontConverter().ConvertFromInvariantString(value); break;
				}
			}
			catch (Exception) { } // an element the stand-in can't read keeps its inherited value
		}

		static Color ParseColor(string s)
		{
			return (Color)new ColorConverter().ConvertFromInvariantString(s.Trim());
		}
	}

	public class CellStyleCollection
	{
		readonly C1FlexGrid grid;
		readonly Dictionary<string, CellStyle> styles = new Dictionary<string, CellStyle>(StringComparer.OrdinalIgnoreCase);

		internal CellStyleCollection(C1FlexGrid grid)
		{
			this.grid = grid;
			Normal = Make("Normal", null);
			Fixed = Make("Fixed", Normal);
			Fixed.BackColor = SystemColors.Control;
			Fixed.ForeColor = SystemColors.ControlText;
			Highlight = Make("Highlight", Normal);
			Highlight.BackColor = SystemColors.Highlight;
			Highlight.ForeColor = SystemColors.HighlightText;
			Focus = Make("Focus", Highlight);
			EmptyArea = Make("EmptyArea", Normal);
			EmptyArea.BackColor = SystemColors.AppWorkspace;
			GrandTotal = Make("GrandTotal", Normal);
			GrandTotal.BackColor = SystemColors.ControlDark;
			GrandTotal.ForeColor = Color.White;
			Disabled = Make("Disabled", Normal);
			Disabled.BackColor = SystemColors.Control;
			Disabled.ForeColor = SystemColors.GrayText;
		}

		CellStyle Make(string name, CellStyle parent)
		{
			var s = new CellStyle(grid, name, parent);
			styles[name] = s;
			return s;
		}

		public CellStyle Normal { get; private set; }
		public CellStyle Fixed { get; private set; }
		public CellStyle Highlight { get; private set; }
		public CellStyle Focus { get; private set; }
		public CellStyle EmptyArea { get; private set; }
		internal CellStyle GrandTotal { get; private set; }
		internal CellStyle Disabled { get; private set; }

		public CellStyle this[string name]
		{
			get { CellStyle s; return styles.TryGetValue(name, out s) ? s : null; }
		}
		public CellStyle this[CellStyleEnum style]
		{
			get { return this[style.ToString()]; }
		}

		public CellStyle Add(string name) { return Add(name, Normal); }
		public CellStyle Add(string name, CellStyle basedOn)
		{
			CellStyle s;
			if (styles.TryGetValue(name, out s))
				return s;
			return Make(name, basedOn ?? Normal);
		}

		/// <summary>StyleInfo text: "Name{Key:Value;Key:Value;}" entries separated by tabs/newlines.</summary>
		internal void Parse(string info)
		{
			if (string.IsNullOrEmpty(info))
				return;
			int pos = 0;
			while (pos < info.Length)
			{
				int open = info.IndexOf('{', pos);
				if (open < 0) break;
				int close = info.IndexOf('}', open);
				if (close < 0) break;
				string name = info.Substring(pos, open - pos).Trim();
				CellStyle s = name.Length > 0 ? Add(name) : null;
				if (s != null)
					foreach (var kv in C1FlexGrid.ParsePairs(info.Substring(open + 1, close - open - 1)))
						s.ParseElement(kv.Key, kv.Value);
				pos = close + 1;
			}
		}
	}
}
