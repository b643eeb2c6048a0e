// Stand-in for ComponentOne C1.Win.C1List (C1List.2): C1Combo as the Visual Basic forms of Market_lib
// use it, a drop-down list of rows with several columns. Written from the callers: in AddItem mode
// AddItem("a;b;c") adds a row split on AddItemSeparator into AddItemCols columns; bound, DataSource is
// a DataTable whose columns are the columns. Text is the display column (DisplayMember, matched to a
// column caption, else column 0) of the selected row, Columns(i).Value column i of it; TextChanged is
// raised once per change of the shown text, also when code sets SelectedIndex or Text. BeforeOpen is
// raised before the list drops down (rows added there show). The drop-down draws the columns with the
// widths of Splits(0).DisplayColumns (0 hides one). The many look properties only keep their values.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1List
{
	public enum ComboStyleEnum { DropdownCombo, SimpleCombo, DropdownList }

	public enum DataModeEnum { Normal, AddItem }

	public enum DropdownPositionEnum { Default, AutoAlign }

	public enum LineStyleEnum { None }

	public class Style
	{
		public Color BackColor { get; set; }

		public Color ForeColor { get; set; }
	}

	public class RowDivider
	{
		public Color Color { get; set; }

		public LineStyleEnum Style { get; set; }
	}

	public class ImageCollection : List<Image>
	{
	}

	public class C1DataColumn
	{
		readonly C1Combo owner;
		readonly int index;

		internal C1DataColumn(C1Combo owner, int index) { this.owner = owner; this.index = index; }

		public string Caption { get; set; }

		internal string DataField { get; set; }

		/// <summary>This column's value in the selected row, Nothing when no row is selected.</summary>
		public object Value { get { return owner.CellValue(owner.SelectedIndex, index); } }
	}

	/// <summary>Columns of a combo; reading past the end adds columns.</summary>
	public class C1DataColumnCollection
	{
		readonly C1Combo owner;
		readonly List<C1DataColumn> list = new List<C1DataColumn>();

		internal C1DataColumnCollection(C1Combo owner) { this.owner = owner; }

		public C1DataColumn this[int index]
		{
			get
			{
				while (list.Count <= index) list.Add(new C1DataColumn(owner, list.Count));
				return list[index];
			}
		}

		public int Count { get { return list.Count; } }

		internal void Clear() { list.Clear(); }
	}

	public class DisplayColumn
	{
		/// <summary>Drop-down width of the column; -1 = share of the free width, 0 = hidden.</summary>
		public int Width { get; set; }
	}

	public class DisplayColumnCollection
	{
		readonly List<DisplayColumn> list = new List<DisplayColumn>();

		public DisplayColumn this[int index]
		{
			get
			{
				while (list.Count <= index) list.Add(new DisplayColumn { Width = -1 });
				return list[index];
			}
		}

		public int Count { get { return list.Count; } }

		internal void Clear() { list.Clear(); }
	}

	public class Split
	{
		public Split() { DisplayColumns = new DisplayColumnCollection(); }

		public DisplayColumnCollection DisplayColumns { get; private set; }
	}

	public class SplitCollection
	{
		readonly Split split = new Split();

		public Split this[int index] { get { return split; } }
	}

	public class C1Combo : ComboBox, ISupportInitialize
	{
		/// <summary>One row of the list; ComboBox.Items holds these.</summary>
		sealed class ComboRow
		{
			public object[] Values;
			public C1Combo Owner;

			public override string ToString() { return Owner.DisplayText(this); }
		}

		object dataSource;
		string lastText = "";
		int addItemCols;

		public C1Combo()
		{
			base.DropDownStyle = ComboBoxStyle.DropDownList;
			base.DrawMode = DrawMode.OwnerDrawFixed;
			Columns = new C1DataColumnCollection(this);
			Splits = new SplitCollection();
			Images = new ImageCollection();
			RowDivider = new RowDivider();
			Style = new Style();
			SelectedStyle = new Style();
			AddItemSeparator = ';';
		}

		public event CancelEventHandler BeforeOpen;

		public C1DataColumnCollection Columns { get; private set; }

		public SplitCollection Splits { get; private set; }

		public DataModeEnum DataMode { get; set; }

		public char AddItemSeparator { get; set; }

		public int AddItemCols
		{
			get { return addItemCols; }
			set { addItemCols = value; if (value > 0) { var c = Columns[value - 1]; } }
		}

		public ComboStyleEnum ComboStyle { get; set; }

		/// <summary>Only names in the list are taken by Text.</summary>
		public bool LimitToList { get; set; }

		/// <summary>The column ColumnWidth applies to.</summary>
		public int Col { get; set; }

		public int ColumnWidth
		{
			get { return Splits[0].DisplayColumns[Col].Width; }
			set { Splits[0].DisplayColumns[Col].Width = value; Invalidate(); }
		}

		public new string DisplayMember { get; set; }

		public new string ValueMember { get; set; }

		/// <summary>A DataTable (or DataView): its columns and rows become the combo's.</summary>
		public new object DataSource
		{
			get { return dataSource; }
			set
			{
				dataSource = value;
				BeginUpdate();
				Items.Clear();
				Columns.Clear();
				DataView view = value as DataView ?? (value is DataTable ? ((DataTable)value).DefaultView : null);
				if (view != null)
				{
					for (int i = 0; i < view.Table.Columns.Count; i++)
					{
						Columns[i].Caption = view.Table.Columns[i].Caption;
						Columns[i].DataField = view.Table.Columns[i].ColumnName;
					}
					foreach (DataRowView r in view) Items.Add(new ComboRow { Owner = this, Values = r.Row.ItemArray });
				}
				EndUpdate();
				OnTextChanged(EventArgs.Empty);
			}
		}

		public int ListCount { get { return Items.Count; } }

		public override string Text
		{
			get { return SelectedIndex < 0 ? "" : DisplayText((ComboRow)Items[SelectedIndex]); }
			set
			{
				int i = string.IsNullOrEmpty(value) ? -1 : FindExact(value, 0, DisplayIndex);
				if (i >= 0 || string.IsNullOrEmpty(value)) SelectedIndex = i;
			}
		}

		public void AddItem(string item)
		{
			string[] parts = (item ?? "").Split(AddItemSeparator);
			int n = AddItemCols > 0 ? AddItemCols : parts.Length;
			var values = new object[n];
			for (int i = 0; i < n; i++) values[i] = i < parts.Length ? parts[i] : "";
			var c = Columns[n - 1];
			Items.Add(new ComboRow { Owner = this, Values = values });
		}

		public void ClearItems()
		{
			Items.Clear();
			OnTextChanged(EventArgs.Empty);
		}

		public void ClearSelected() { SelectedIndex = -1; }

		public void OpenCombo() { if (Visible && IsHandleCreated) DroppedDown = true; }

		public void CloseCombo() { if (DroppedDown) DroppedDown = false; }

		/// <summary>The first row whose display text is s (ignoring case), else the first that begins with it.</summary>
		public new int FindString(string s) { return FindString(s, 0, DisplayIndex); }

		/// <summary>As FindString(s), searching column col from row start.</summary>
		public int FindString(string s, int start, int col)
		{
			int i = FindExact(s, start, col);
			if (i >= 0) return i;
			for (i = Math.Max(0, start); i < Items.Count; i++)
				if (CellText(i, col).StartsWith(s ?? "", StringComparison.CurrentCultureIgnoreCase)) return i;
			return -1;
		}

		int FindExact(string s, int start, int col)
		{
			for (int i = Math.Max(0, start); i < Items.Count; i++)
				if (string.Equals(CellText(i, col), s, StringComparison.CurrentCultureIgnoreCase)) return i;
			return -1;
		}

		int DisplayIndex
		{
			get
			{
				if (!string.IsNullOrEmpty(DisplayMember))
					for (int i = 0; i < Columns.Count; i++)
						if (Columns[i].Caption == DisplayMember || Columns[i].DataField == DisplayMember) return i;
				return 0;
			}
		}

		internal object CellValue(int row, int col)
		{
			if (row < 0 || row >= Items.Count) return null;
			object[] v = ((ComboRow)Items[row]).Values;
			return col < v.Length ? v[col] : null;
		}

		string CellText(int row, int col) { return Convert.ToString(CellValue(row, col)) ?? ""; }

		string DisplayText(ComboRow r) { int i = DisplayIndex; return i < r.Values.Length ? Convert.ToString(r.Values[i]) : ""; }

		protected override void OnTextChanged(EventArgs e)
		{
			string t = Text;
			if (t == lastText) return;
			lastText = t;
			base.OnTextChanged(e);
		}

		protected override void OnSelectedIndexChanged(EventArgs e)
		{
			base.OnSelectedIndexChanged(e);
			OnTextChanged(e);
		}

		protected override void OnDropDown(EventArgs e)
		{
			var ce = new CancelEventArgs();
			bool empty = Items.Count == 0;
			if (BeforeOpen != null) BeforeOpen(this, ce);
			if (ce.Cancel) { BeginInvoke(new MethodInvoker(() => DroppedDown = false)); return; }
			base.OnDropDown(e);
			// Under Mono a click on a list still empty raises this without dropping it: filled above, it drops now.
			if (empty && Items.Count > 0 && !DroppedDown) DroppedDown = true;
		}

		protected override void OnDrawItem(DrawItemEventArgs e)
		{
			e.DrawBackground();
			if (e.Index >= 0 && e.Index < Items.Count)
			{
				var row = (ComboRow)Items[e.Index];
				Color fore = (e.State & DrawItemState.Selected) != 0 ? SystemColors.HighlightText : ForeColor;
				const TextFormatFlags flags = TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine;
				if ((e.State & DrawItemState.ComboBoxEdit) != 0 || row.Values.Length < 2)
					TextRenderer.DrawText(e.Graphics, DisplayText(row), Font, e.Bounds, fore, flags);
				else
				{
					int[] widths = ColumnWidths(row.Values.Length, e.Bounds.Width);
					int x = e.Bounds.X;
					for (int i = 0; i < widths.Length; i++)
					{
						if (widths[i] <= 0) continue;
						TextRenderer.DrawText(e.Graphics, Convert.ToString(row.Values[i]), Font, new Rectangle(x, e.Bounds.Y, widths[i], e.Bounds.Height), fore, flags);
						x += widths[i];
					}
				}
			}
			e.DrawFocusRectangle();
		}

		/// <summary>Set widths as given, the rest share what is left of the drop-down width.</summary>
		int[] ColumnWidths(int count, int total)
		{
			var widths = new int[count];
			int free = total, auto = 0;
			for (int i = 0; i < count; i++)
			{
				widths[i] = i < Splits[0].DisplayColumns.Count ? Splits[0].DisplayColumns[i].Width : -1;
				if (widths[i] < 0) auto++; else free -= widths[i];
			}
			for (int i = 0; i < count; i++)
				if (widths[i] < 0) widths[i] = Math.Max(0, free / auto);
			return widths;
		}

		// Look-only settings (the designer's and the forms'): kept, not drawn.
		public bool AllowSort { get; set; }
		public bool AutoCompletion { get; set; }
		public bool AutoDropDown { get; set; }
		public string Caption { get; set; }
		public int CaptionHeight { get; set; }
		public Style CaptionStyle { get; set; }
		public CharacterCasing CharacterCasing { get; set; }
		public int ColumnCaptionHeight { get; set; }
		public int ColumnFooterHeight { get; set; }
		public bool ColumnFooters { get; set; }
		public bool ColumnHeaders { get; set; }
		public int ContentHeight { get; set; }
		public Color DeadAreaBackColor { get; set; }
		public DropdownPositionEnum DropdownPosition { get; set; }
		public Color EditorBackColor { get; set; }
		public Font EditorFont { get; set; }
		public Color EditorForeColor { get; set; }
		public int EditorHeight { get; set; }
		public Style EvenRowStyle { get; set; }
		public bool ExtendRightColumn { get; set; }
		public Style FooterStyle { get; set; }
		public int GapHeight { get; set; }
		public Style HeadingStyle { get; set; }
		public Style HighLightRowStyle { get; set; }
		public ImageCollection Images { get; private set; }
		public long MatchEntryTimeout { get; set; }
		public Cursor MouseCursor { get; set; }
		public Style OddRowStyle { get; set; }
		public bool PartialRightColumn { get; set; }
		public string PropBag { get; set; }
		public RowDivider RowDivider { get; private set; }
		public Color RowSubDividerColor { get; set; }
		public Style SelectedStyle { get; set; }
		public Style Style { get; set; }
		public bool SuperBack { get; set; }

		public void BeginInit() { }

		public void EndInit() { }
	}
}
