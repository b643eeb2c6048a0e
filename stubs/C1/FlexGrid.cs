// Stand-in for ComponentOne's C1FlexGrid (C1.Win.C1FlexGrid.C1FlexGrid), written from the callers
// in this repository: a self-painted WinForms grid with its own row/column model (FlexGridModel.cs),
// data binding to DataTable/BindingSource/IBindingList sources with live refresh, typed unbound
// cells, named styles (FlexGridTypes.cs), outline nodes, a grand-total subtotal, owner draw,
// selection with its events, header-click sorting, in-place editing, row dragging and hit testing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Text;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
	public class C1FlexGrid : Control, ISupportInitialize
	{
		readonly RowCollection rows;
		readonly ColumnCollection cols;
		readonly CellStyleCollection styles;
		readonly GridTree tree;
		readonly VScrollBar vbar = new VScrollBar();
		readonly HScrollBar hbar = new HScrollBar();
		bool updatingBars;

		int row = -1, col = -1, rowSel = -1, colSel = -1;
		int scrollX, scrollY;
		bool redraw = true, layoutDirty = true;
		int[] rowTop = new int[0], rowH = new int[0], colLeft = new int[0], colW = new int[0];
		int totalH, totalW, fixedH, fixedW, viewW, viewH, scrollRowStart;

		object dataSource;
		string dataMember;
		IList list;
		IBindingList bindingList;
		Column sortCol;
		ListSortDirection sortDir;

		string columnInfo, styleInfo;
		Util.BaseControls.BorderStyleEnum borderStyle = Util.BaseControls.BorderStyleEnum.Fixed3D;
		ScrollBars scrollBars = ScrollBars.Both;
		DropModeEnum dropMode;
		SelectionModeEnum selectionMode = SelectionModeEnum.CellRange;
		AllowMergingEnum allowMerging;
		bool extendLastCol;

		TextBox editor;
		int editRow = -1, editCol = -1;

		// mouse state
		int hoverRow = -1, hoverCol = -1;
		int resizeCol = -1, resizeStartX, resizeStartW;
		int dragRow = -1, dragTarget = -1;
		bool dragActive;
		Point downPoint;
		int downRow = -1, downCol = -1;

		public C1FlexGrid()
		{
			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer |
				ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
			rows = new RowCollection(this);
			cols = new ColumnCollection(this);
			styles = new CellStyleCollection(this);
			tree = new GridTree(this);
			AllowEditing = true;
			AllowResizing = AllowResizingEnum.Columns;
			AllowSorting = AllowSortingEnum.SingleColumn;
			AutoGenerateColumns = true;
			ShowSort = true;
			rows.Count = 50;
			cols.Count = 10;
			vbar.Visible = hbar.Visible = false;
			vbar.Cursor = hbar.Cursor = Cursors.Default;
			vbar.ValueChanged += delegate { if (!updatingBars) SetScroll(scrollX, vbar.Value); };
			hbar.ValueChanged += delegate { if (!updatingBars) SetScroll(hbar.Value, scrollY); };
			Controls.Add(vbar);
			Controls.Add(hbar);
		}

		#region Properties

		public RowCollection Rows { get { return rows; } }
		public ColumnCollection Cols { get { return cols; } }
		public CellStyleCollection Styles { get { return styles; } }
		public GridTree Tree { get { return tree; } }

		public AllowDraggingEnum AllowDragging { get; set; }
		public bool AllowEditing { get; set; }
		public AllowMergingEnum AllowMerging { get { return allowMerging; } set { allowMerging = value; Invalidate(); } }
		public AllowResizingEnum AllowResizing { get; set; }
		public AllowSortingEnum AllowSorting { get; set; }
		/// <summary>Bound grids create one column per list property.</summary>
		public bool AutoGenerateColumns { get; set; }
		public DrawModeEnum DrawMode { get; set; }
		public SubtotalPositionEnum SubtotalPosition { get; set; }

		// look-only settings
		public bool AutoResize { get; set; }
		public double AutoSearchDelay { get; set; }
		public EditFlags EditOptions { get; set; }
		public FocusRectEnum FocusRect { get; set; }
		public ScrollFlags ScrollOptions { get; set; }
		public bool ScrollTips { get; set; }
		public bool ShowSort { get; set; }
		public ShowThemedHeadersEnum ShowThemedHeaders { get; set; }
		public bool UseCompatibleTextRendering { get; set; }

		public Util.BaseControls.BorderStyleEnum BorderStyle
		{
			get { return borderStyle; }
			set { borderStyle = value; InvalidateLayout(); }
		}
		public ScrollBars ScrollBars { get { return scrollBars; } set { scrollBars = value; InvalidateLayout(); } }
		public bool ExtendLastCol { get { return extendLastCol; } set { extendLastCol = value; InvalidateLayout(); } }
		/// <summary>Manual: the application handles drops (AllowDrop).</summary>
		public DropModeEnum DropMode { get { return dropMode; } set { dropMode = value; AllowDrop = value == DropModeEnum.Manual; } }
		public SelectionModeEnum SelectionMode { get { return selectionMode; } set { selectionMode = value; Invalidate(); } }

		/// <summary>False suspends painting.</summary>
		public bool Redraw
		{
			get { return redraw; }
			set { redraw = value; if (value) InvalidateLayout(); }
		}

		/// <summary>"cols,fixedCols,0,0,0,defaultWidth,Columns:i{Key:Value;...}\t..."</summary>
		public string ColumnInfo
		{
			get { return columnInfo; }
			set { columnInfo = value; ParseColumnInfo(value); }
		}
		/// <summary>"StyleName{Key:Value;...}\t..." (BackColor, ForeColor, TextAlign, TextEffect, Font).</summary>
		public string StyleInfo
		{
			get { return styleInfo; }
			set { styleInfo = value; styles.Parse(value); }
		}

		public object this[int row, int col]
		{
			get { return GetData(row, col); }
			set { SetData(row, col, value); }
		}
		public object this[int row, string colName]
		{
			get { return GetData(row, ColIndex(colName)); }
			set { SetData(row, ColIndex(colName), value); }
		}

		int ColIndex(string name)
		{
			int c = cols.IndexOf(name);
			if (c < 0)
				throw new ArgumentException("Column '" + name + "' not found.", "colName");
			return c;
		}

		#endregion

		#region Data binding

		public object DataSource
		{
			get { return dataSource; }
			set { dataSource = value; Bind(); }
		}
		public string DataMember
		{
			get { return dataMember; }
			set { dataMember = value; if (dataSource != null) Bind(); }
		}

		internal bool IsBound { get { return list != null; } }

		void Bind()
		{
			EndEditing(false);
			if (bindingList != null)
				bindingList.ListChanged -= OnListChanged;
			list = null;
			bindingList = null;
			sortCol = null;
			if (dataSource != null)
			{
				list = ListBindingHelper.GetList(dataSource, dataMember) as IList;
				bindingList = list as IBindingList;
				if (bindingList != null)
					bindingList.ListChanged += OnListChanged;
			}
			if (list != null)
				BuildColumns();
			else
				foreach (Column c in cols.List) c.Prop = null;
			BuildRows();
		}

		PropertyDescriptorCollection ItemProperties()
		{
			var result = new List<PropertyDescriptor>();
			foreach (PropertyDescriptor pd in ListBindingHelper.GetListItemProperties(list))
				if (pd.PropertyType == typeof(string) || pd.PropertyType == typeof(byte[]) || !typeof(IList).IsAssignableFrom(pd.PropertyType))
					result.Add(pd);
			return new PropertyDescriptorCollection(result.ToArray());
		}

		void BuildColumns()
		{
			var props = ItemProperties();
			if (AutoGenerateColumns)
			{
				// design-time columns (named, not yet bound) lend their places and settings to the generated ones,
				// also after a source without fields yet (a BindingSource still initializing); other fields follow
				for (int i = cols.Fixed; i < cols.List.Count; i++)
				{
					Column c = cols.List[i];
					if (c.Prop == null && c.Name != null && Designed(c.Name) == null) designed.Add(c);
				}
				cols.List.RemoveRange(cols.Fixed, cols.List.Count - cols.Fixed);
				var ordered = new List<PropertyDescriptor>();
				foreach (Column d in designed)
					if (props.Find(d.Name, true) != null) ordered.Add(props.Find(d.Name, true));
				foreach (PropertyDescriptor pd in props)
					if (!ordered.Contains(pd)) ordered.Add(pd);
				foreach (PropertyDescriptor pd in ordered)
				{
					var c = new Column(this) { Name = pd.Name, caption = pd.DisplayName, DataType = Unwrap(pd.PropertyType), Prop = pd };
					Column o = Designed(pd.Name);
					if (o != null)
					{
						if (o.WidthSet) c.Width = o.Width;
						c.Visible = o.Visible;
						if (o.caption != null) c.caption = o.caption;
						c.Format = o.Format;
						c.Style = o.Style;
					}
					cols.List.Add(c);
				}
			}
			else
			{
				foreach (Column c in cols.List)
					c.Prop = c.Name == null ? null : props.Find(c.Name, true);
			}
			ColsChanged();
		}

		readonly List<Column> designed = new List<Column>();
		Column Designed(string name) { return designed.Find(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase)); }

		static Type Unwrap(Type t) { return Nullable.GetUnderlyingType(t) ?? t; }

		void BuildRows()
		{
			EndEditing(false);
			var keep = rows.List.GetRange(0, Math.Min(rows.Fixed, rows.List.Count));
			// a bound grid keeps only its fixed rows; unbound grids keep everything
			if (list == null)
			{
				foreach (Row r in rows.List) r.DataIndex = -1;
				RowsChanged();
				return;
			}
			rows.List.Clear();
			rows.List.AddRange(keep);
			for (int i = 0; i < list.Count; i++)
				rows.List.Add(new Row(this) { DataIndex = i });
			RowsChanged();
		}

		void OnListChanged(object sender, ListChangedEventArgs e)
		{
			switch (e.ListChangedType)
			{
				case ListChangedType.ItemChanged:
					Invalidate();
					break;
				case ListChangedType.ItemAdded:
				case ListChangedType.ItemDeleted:
					if (e.NewIndex < 0) goto default;
					// keep the grid's other rows (subtotals, fixed) and shift the list positions
					bool added = e.ListChangedType == ListChangedType.ItemAdded;
					int at = -1;
					for (int i = rows.Fixed; i < rows.List.Count; i++)
					{
						Row r = rows.List[i];
						if (r.DataIndex < 0) continue;
						if (at < 0 && r.DataIndex >= e.NewIndex) at = i;
						if (r.DataIndex > e.NewIndex || (added && r.DataIndex == e.NewIndex)) r.DataIndex += added ? 1 : -1;
					}
					if (added)
						rows.List.Insert(at < 0 ? rows.List.Count : at, new Row(this) { DataIndex = e.NewIndex });
					else if (at >= 0 && rows.List[at].DataIndex == e.NewIndex)
						rows.List.RemoveAt(at);
					RowsChanged();
					break;
				case ListChangedType.ItemMoved:
					// the cursor follows its item, as the binding's current position does
					bool moved = row >= rows.Fixed && rows.List[row].DataIndex == e.OldIndex;
					BuildRows();
					if (moved) Row = rows.Fixed + e.NewIndex;
					break;
				case ListChangedType.PropertyDescriptorAdded:
				case ListChangedType.PropertyDescriptorChanged:
				case ListChangedType.PropertyDescriptorDeleted:
					BuildColumns();
					BuildRows();
					break;
				default:
					if (SchemaChanged())
						BuildColumns();
					BuildRows();
					break;
			}
		}

		bool SchemaChanged()
		{
			var names = new List<string>();
			foreach (Column c in cols.List)
				if (c.Prop != null) names.Add(c.Prop.Name);
			var props = ItemProperties();
			if (props.Count != names.Count)
				return AutoGenerateColumns;
			for (int i = 0; i < props.Count; i++)
				if (!names.Contains(props[i].Name)) return true;
			return false;
		}

		internal object GetDataItem(Row r)
		{
			if (list == null || r.DataIndex < 0 || r.DataIndex >= list.Count)
				return null;
			return list[r.DataIndex];
		}

		#endregion

		#region Cell values

		internal object GetData(int r, int c)
		{
			Row rw = rows[r];
			Column cl = cols[c];
			if (r == 0 && rows.Fixed > 0)
				return cl.caption;
			if (cl.Prop != null && rw.DataIndex >= 0 && !(rw.Cells != null && rw.Cells.ContainsKey(cl)))
			{
				object item = GetDataItem(rw);
				return item == null ? null : cl.Prop.GetValue(item);
			}
			object v;
			return rw.Cells != null && rw.Cells.TryGetValue(cl, out v) ? v : null;
		}

		internal void SetData(int r, int c, object value)
		{
			Row rw = rows[r];
			Column cl = cols[c];
			if (r == 0 && rows.Fixed > 0)
			{
				cl.Caption = value == null ? null : value.ToString();
				return;
			}
			object item = cl.Prop != null && rw.DataIndex >= 0 ? GetDataItem(rw) : null;
			if (item != null)
			{
				object v;
				if (!TryConvert(value, Unwrap(cl.Prop.PropertyType), out v)) v = value;
				if (v == null && item is DataRowView) v = DBNull.Value;
				cl.Prop.SetValue(item, v);
				var drv = item as DataRowView;
				if (drv != null && drv.IsEdit) drv.EndEdit();
			}
			else
			{
				object v;
				if (!TryConvert(value, GetCellDataType(r, c), out v)) v = value;
				if (rw.Cells == null) rw.Cells = new Dictionary<Column, object>();
				rw.Cells[cl] = v;
			}
			Invalidate();
		}

		/// <summary>Type that values of a cell are converted to: row style, row, column style,
		/// column, bound property.</summary>
		internal Type GetCellDataType(int r, int c)
		{
			Row rw = rows[r];
			Column cl = cols[c];
			if (rw.Style != null && rw.Style.HasDataType) return rw.Style.DataType;
			if (rw.DataType != null) return rw.DataType;
			if (cl.Style != null && cl.Style.HasDataType) return cl.Style.DataType;
			if (cl.DataType != null) return cl.DataType;
			return cl.Prop != null ? Unwrap(cl.Prop.PropertyType) : null;
		}

		static bool TryConvert(object value, Type t, out object result)
		{
			result = value;
			if (value == null || value is DBNull || t == null || t == typeof(object) || t.IsInstanceOfType(value))
				return true;
			try
			{
				var s = value as string;
				if (t == typeof(string))
					result = value.ToString();
				else if (s != null && s.Trim().Length == 0)
					return false;
				else if (s != null && (t == typeof(float) || t == typeof(double) || t == typeof(decimal)))
					result = Convert.ChangeType(double.Parse(s.Replace(" ", "").Replace("\u00a0", ""), NumberStyles.Any, CultureInfo.CurrentCulture), t, CultureInfo.CurrentCulture);
				else if (value is IConvertible && typeof(IConvertible).IsAssignableFrom(t) && !t.IsEnum)
					result = Convert.ChangeType(value, t, CultureInfo.CurrentCulture);
				else
				{
					TypeConverter tc = TypeDescriptor.GetConverter(t);
					if (!tc.CanConvertFrom(value.GetType())) return false;
					result = tc.ConvertFrom(null, CultureInfo.CurrentCulture, value);
				}
				return true;
			}
			catch (Exception)
			{
				result = value;
				return false;
			}
		}

		internal string GetDisplayText(int r, int c)
		{
			object v = GetData(r, c);
			if (v == null || v is DBNull || v is Color || v is Image)
				return string.Empty;
			string format = cols[c].Format;
			var f = v as IFormattable;
			if (f != null && !string.IsNullOrEmpty(format) && r >= rows.Fixed)
				return f.ToString(format, CultureInfo.CurrentCulture);
			return v.ToString();
		}

		bool IsCheckCell(int r, int c)
		{
			if (r < rows.Fixed || c < cols.Fixed) return false;
			return GetCellDataType(r, c) == typeof(bool) || GetData(r, c) is bool;
		}

		public void SetCellImage(int row, int col, Image newImage)
		{
			Row r = rows[row];
			if (r.Images == null) r.Images = new Dictionary<Column, Image>();
			if (newImage == null) r.Images.Remove(cols[col]);
			else r.Images[cols[col]] = newImage;
			Invalidate();
		}

		public Row AddItem(string item) { return AddItem(item, rows.Count); }
		/// <summary>Inserts a row at index; the tab-separated items fill columns from 0.</summary>
		public Row AddItem(string item, int index)
		{
			Row r = rows.Insert(index);
			string[] parts = (item ?? string.Empty).Split('\t');
			for (int c = 0; c < parts.Length && c < cols.Count; c++)
				SetData(r.Index, c, parts[c]);
			return r;
		}

		public int FindRow(string strFind, int rowStart, int col, bool caseSensitive, bool fullMatch, bool wrap)
		{
			var cmp = caseSensitive ? StringComparison.CurrentCulture : StringComparison.CurrentCultureIgnoreCase;
			return Find(rowStart, wrap, r =>
			{
				string t = GetDisplayText(r, col);
				return fullMatch ? string.Equals(t, strFind, cmp) : t.StartsWith(strFind ?? string.Empty, cmp);
			});
		}

		public int FindRow(object objFind, int rowStart, int col, bool wrap)
		{
			return Find(rowStart, wrap, r =>
			{
				object v = GetData(r, col);
				if (Equals(v, objFind)) return true;
				return v != null && objFind != null && v.ToString() == objFind.ToString();
			});
		}

		int Find(int start, bool wrap, Predicate<int> match)
		{
			for (int r = Math.Max(0, start); r < rows.Count; r++)
				if (match(r)) return r;
			if (wrap)
				for (int r = rows.Fixed; r < Math.Min(start, rows.Count); r++)
					if (match(r)) return r;
			return -1;
		}

		public void AutoSizeCols()
		{
			using (Graphics g = CreateGraphics())
			{
				for (int c = 0; c < cols.Count; c++)
				{
					Column cl = cols[c];
					if (!cl.Visible) continue;
					int w = 20;
					int n = Math.Min(rows.Count, 2000);
					for (int r = 0; r < n; r++)
					{
						Row rw = rows[r];
						string t = GetDisplayText(r, c);
						int tw = t.Length == 0 ? 0 : TextRenderer.MeasureText(g, t, StyleFor(r, c).Font).Width + 6;
						if (c == tree.Column && rw.isNode) tw += 14 + rw.level * tree.Indent + (rw.nodeImage != null ? rw.nodeImage.Width + 2 : 0);
						w = Math.Max(w, tw);
					}
					cl.Width = w;
				}
			}
		}

		#endregion

		#region Subtotals

		public void Subtotal(AggregateEnum function)
		{
			if (function != AggregateEnum.Clear)
				throw new NotSupportedException("Subtotal needs a column to total.");
			for (int i = rows.Count - 1; i >= 0; i--)
				if (rows[i].IsSubtotal) rows.Remove(i);
		}

		/// <summary>Grand total (groupOn empty): one node row of the given level above or below the
		/// data, holding the sum of column totalOn over all data rows.</summary>
		public void Subtotal(AggregateEnum function, int level, string groupOn, string totalOn)
		{
			if (function == AggregateEnum.Clear)
			{
				Subtotal(function);
				return;
			}
			if (!string.IsNullOrEmpty(groupOn))
				throw new NotSupportedException("Only grand totals (empty groupOn) are supported.");
			int tc = ColIndex(totalOn);
			Row total = null;
			foreach (Row r in rows.List)
				if (r.IsSubtotal && r.level == level) total = r;
			if (total == null)
			{
				total = rows.Insert(SubtotalPosition == SubtotalPositionEnum.AboveData ? rows.Fixed : rows.Count);
				total.IsSubtotal = true;
				total.isNode = true;
				total.level = level;
				total.Style = styles.GrandTotal;
			}
			// The total is always a sum, whatever the function argument is. C1FlexGrid computes
			// the aggregate that was asked for, such as Average, Count or Max, so anything other
			// than Sum or Clear gives a different number in this stub.
			double sum = 0;
			for (int r = rows.Fixed; r < rows.Count; r++)
			{
				if (rows[r].IsSubtotal) continue;
				object v = GetData(r, tc);
				if (v is IConvertible && !(v is string) && !(v is DBNull) && !(v is bool) && !(v is DateTime))
					sum += Convert.ToDouble(v, CultureInfo.InvariantCulture);
			}
			object value;
			if (!TryConvert(sum, cols[tc].DataType, out value)) value = sum;
			if (total.Cells == null) total.Cells = new Dictionary<Column, object>();
			total.Cells[cols[tc]] = value;
			InvalidateLayout();
		}

		#endregion

		#region Tree

		internal Row ParentNodeRow(Row r)
		{
			int lvl = r.isNode ? r.level : int.MaxValue;
			for (int i = r.index - 1; i >= 0; i--)
			{
				Row p = rows.List[i];
				if (p.isNode && p.level < lvl) return p;
			}
			return null;
		}

		internal void SetCollapsed(Row r, bool value, bool user)
		{
			if (r.collapsed == value) return;
			var e = new RowColEventArgs(r.index, tree.Column);
			if (BeforeCollapse != null) BeforeCollapse(this, e);
			if (e.Cancel) return;
			// The user flag is ignored, so BeforeCollapse fires for code and mouse alike. No
			// AfterCollapse event follows the change, while C1FlexGrid raises one once the node
			// has collapsed or expanded.
			r.collapsed = value;
			InvalidateLayout();
		}

		bool HasDescendants(Row r)
		{
			return r.isNode && r.Node.EndIndex() > r.index + 1;
		}

		#endregion

		#region Layout and geometry

		int BorderWidth { get { return borderStyle == Util.BaseControls.BorderStyleEnum.None ? 0 : 1; } }

		internal void InvalidateLayout()
		{
			layoutDirty = true;
			Invalidate();
		}

		internal void RowsChanged()
		{
			rows.Renumber();
			ClampSelection();
			InvalidateLayout();
		}

		internal void ColsChanged()
		{
			cols.Renumber();
			ClampSelection();
			InvalidateLayout();
		}

		void EnsureLayout()
		{
			if (!layoutDirty) return;
			layoutDirty = false;
			int n = rows.Count;
			rowTop = new int[n]; rowH = new int[n];
			int hideAbove = -1;
			int acc = 0;
			scrollRowStart = Math.Min(rows.Fixed + rows.Frozen, n);
			for (int i = 0; i < n; i++)
			{
				Row r = rows.List[i];
				int lvl = r.isNode ? r.level : int.MaxValue;
				if (i >= rows.Fixed && hideAbove >= 0 && lvl > hideAbove)
					r.hidden = true;
				else
				{
					if (i >= rows.Fixed) hideAbove = -1;
					r.hidden = !r.Visible;
					if (r.isNode && r.collapsed && i >= rows.Fixed) hideAbove = r.level;
				}
				rowTop[i] = acc;
				// Every visible row gets Rows.DefaultSize here. C1FlexGrid instead gives a row its
				// own Height when one is set, so per-row heights have no effect in this stub.
				rowH[i] = r.hidden ? 0 : rows.DefaultSize;
				acc += rowH[i];
			}
			totalH = acc;
			fixedH = scrollRowStart < n ? rowTop[scrollRowStart] : totalH;

			int m = cols.Count;
			colLeft = new int[m]; colW = new int[m];
			acc = 0;
			int lastVisible = -1;
			for (int c = 0; c < m; c++)
			{
				Column cl = cols.List[c];
				colLeft[c] = acc;
				colW[c] = cl.Visible ? Math.Max(0, cl.Width) : 0;
				if (cl.Visible) lastVisible = c;
				acc += colW[c];
			}
			totalW = acc;
			int fc = Math.Min(cols.Fixed, m);
			fixedW = fc < m ? colLeft[fc] : totalW;

			int b = BorderWidth;
			int cw = Math.Max(0, ClientSize.Width - 2 * b), ch = Math.Max(0, ClientSize.Height - 2 * b);
			bool allowV = scrollBars == ScrollBars.Vertical || scrollBars == ScrollBars.Both;
			bool allowH = scrollBars == ScrollBars.Horizontal || scrollBars == ScrollBars.Both;
			bool needV = false, needH = false;
			for (int pass = 0; pass < 2; pass++)
			{
				viewW = cw - (needV ? vbar.Width : 0);
				viewH = ch - (needH ? hbar.Height : 0);
				needV = allowV && totalH > viewH;
				needH = allowH && totalW > viewW;
			}
			viewW = Math.Max(0, cw - (needV ? vbar.Width : 0));
			viewH = Math.Max(0, ch - (needH ? hbar.Height : 0));
			if (extendLastCol && lastVisible >= 0 && totalW < viewW)
			{
				colW[lastVisible] += viewW - totalW;
				totalW = viewW;
			}
			scrollX = Math.Max(0, Math.Min(scrollX, totalW - viewW));
			scrollY = Math.Max(0, Math.Min(scrollY, totalH - viewH));

			updatingBars = true;
			try
			{
				vbar.Visible = needV;
				hbar.Visible = needH;
				if (needV)
				{
					vbar.Bounds = new Rectangle(b + viewW, b, vbar.Width, viewH);
					vbar.Minimum = 0;
					vbar.Maximum = Math.Max(0, totalH - fixedH - 1);
					vbar.LargeChange = Math.Max(1, viewH - fixedH);
					vbar.SmallChange = Math.Max(1, rows.DefaultSize);
					vbar.Value = Math.Min(scrollY, vbar.Maximum);
				}
				if (needH)
				{
					hbar.Bounds = new Rectangle(b, b + viewH, viewW, hbar.Height);
					hbar.Minimum = 0;
					hbar.Maximum = Math.Max(0, totalW - fixedW - 1);
					hbar.LargeChange = Math.Max(1, viewW - fixedW);
					hbar.SmallChange = 20;
					hbar.Value = Math.Min(scrollX, hbar.Maximum);
				}
			}
			finally { updatingBars = false; }
		}

		internal int GetRowTop(int r) { EnsureLayout(); return r >= 0 && r < rowTop.Length ? rowTop[r] : 0; }
		internal int GetColLeft(int c) { EnsureLayout(); return c >= 0 && c < colLeft.Length ? colLeft[c] : 0; }

		int RowY(int r) { return BorderWidth + (r < scrollRowStart ? rowTop[r] : rowTop[r] - scrollY); }
		int ColX(int c) { return BorderWidth + (c < cols.Fixed ? colLeft[c] : colLeft[c] - scrollX); }

		public Rectangle GetCellRect(int row, int col) { return GetCellRect(row, col, false); }
		public Rectangle GetCellRect(int row, int col, bool show)
		{
			if (show) ShowCell(row, col);
			EnsureLayout();
			if (row < 0 || row >= rows.Count || col < 0 || col >= cols.Count) return Rectangle.Empty;
			return new Rectangle(ColX(col), RowY(row), colW[col], rowH[row]);
		}

		public Point ScrollPosition
		{
			get { EnsureLayout(); return new Point(-scrollX, -scrollY); }
			set { EnsureLayout(); SetScroll(-value.X, -value.Y); }
		}

		/// <summary>The part of the client area where rows and columns scroll.</summary>
		public Rectangle ScrollableRectangle
		{
			get
			{
				EnsureLayout();
				int b = BorderWidth;
				return new Rectangle(b + fixedW, b + fixedH, Math.Max(0, viewW - fixedW), Math.Max(0, viewH - fixedH));
			}
		}

		CellRange VisibleRange() { int t = TopRow; return new CellRange(t, LeftColInView(), t, LeftColInView()); }

		int LeftColInView()
		{
			for (int c = cols.Fixed; c < cols.Count; c++)
				if (colW[c] > 0 && colLeft[c] + colW[c] > fixedW + scrollX) return c;
			return cols.Fixed;
		}

		void SetScroll(int x, int y)
		{
			EnsureLayout();
			x = Math.Max(0, Math.Min(x, totalW - viewW));
			y = Math.Max(0, Math.Min(y, totalH - viewH));
			if (x == scrollX && y == scrollY) return;
			EndEditing(true);
			scrollX = x;
			scrollY = y;
			updatingBars = true;
			try
			{
				if (vbar.Visible) vbar.Value = Math.Max(vbar.Minimum, Math.Min(y, vbar.Maximum));
				if (hbar.Visible) hbar.Value = Math.Max(hbar.Minimum, Math.Min(x, hbar.Maximum));
			}
			finally { updatingBars = false; }
			Invalidate();
			if (AfterScroll != null) AfterScroll(this, new RangeEventArgs(VisibleRange()));
		}

		/// <summary>First scrollable row shown at the top.</summary>
		public int TopRow
		{
			get
			{
				EnsureLayout();
				for (int r = scrollRowStart; r < rows.Count; r++)
					if (rowH[r] > 0 && rowTop[r] + rowH[r] > fixedH + scrollY) return r;
				return rows.Fixed;
			}
			set
			{
				EnsureLayout();
				if (value >= scrollRowStart && value < rows.Count)
					SetScroll(scrollX, rowTop[value] - fixedH);
			}
		}

		public void ShowCell(int row, int col)
		{
			EnsureLayout();
			int x = scrollX, y = scrollY;
			if (row >= 0 && row < scrollRowStart) y = 0;       // a fixed cell: back to the top
			if (col >= 0 && col < cols.Fixed) x = 0;
			if (row >= scrollRowStart && row < rows.Count)
			{
				int top = rowTop[row] - fixedH, bottom = rowTop[row] + rowH[row] - viewH;
				if (y > top) y = top;
				else if (y < bottom) y = bottom;
			}
			if (col >= cols.Fixed && col < cols.Count)
			{
				int left = colLeft[col] - fixedW, right = colLeft[col] + colW[col] - viewW;
				if (x > left) x = left;
				else if (x < right) x = Math.Min(right, left);
			}
			SetScroll(x, y);
		}

		public HitTestInfo HitTest() { return HitTest(PointToClient(Control.MousePosition)); }
		public HitTestInfo HitTest(int x, int y) { return HitTest(new Point(x, y)); }
		public HitTestInfo HitTest(Point pt)
		{
			EnsureLayout();
			int r = RowAt(pt.Y), c = ColAt(pt.X);
			HitTestTypeEnum type = HitTestTypeEnum.None;
			if (r >= 0 && c >= 0)
				type = r < rows.Fixed ? HitTestTypeEnum.ColumnHeader : c < cols.Fixed ? HitTestTypeEnum.RowHeader :
					OnTreeButton(r, c, pt.X) ? HitTestTypeEnum.OutlineTree : HitTestTypeEnum.Cell;
			return new HitTestInfo(r, c, type, pt);
		}

		/// <summary>Whether x is on the collapse/expand button of the node row r's tree cell.</summary>
		bool OnTreeButton(int r, int c, int x)
		{
			Row rw = rows[r];
			int gx = ColX(c) + 2 + rw.level * tree.Indent;
			return c == tree.Column && rw.isNode && HasDescendants(rw) && x >= gx - 2 && x <= gx + 10;
		}

		int RowAt(int y)
		{
			int b = BorderWidth;
			if (y < b || y >= b + viewH) return -1;
			for (int r = 0; r < scrollRowStart; r++)
				if (rowH[r] > 0 && y >= RowY(r) && y < RowY(r) + rowH[r]) return r;
			if (y < b + fixedH) return -1;
			int cy = y - b + scrollY;
			int lo = scrollRowStart, hi = rows.Count - 1, found = -1;
			while (lo <= hi)
			{
				int mid = (lo + hi) / 2;
				if (rowTop[mid] <= cy) { found = mid; lo = mid + 1; } else hi = mid - 1;
			}
			while (found >= scrollRowStart && rowH[found] == 0) found--;
			return found >= scrollRowStart && cy < rowTop[found] + rowH[found] ? found : -1;
		}

		int ColAt(int x)
		{
			int b = BorderWidth;
			if (x < b || x >= b + viewW) return -1;
			for (int c = 0; c < cols.Count; c++)
			{
				if (colW[c] == 0) continue;
				int cx = ColX(c);
				if (c >= cols.Fixed && x < b + fixedW) continue;
				if (x >= cx && x < cx + colW[c]) return c;
			}
			return -1;
		}

		public void Invalidate(int row, int col)
		{
			Rectangle r = GetCellRect(row, col);
			if (!r.IsEmpty) Invalidate(r);
		}

		protected override void OnResize(EventArgs e)
		{
			InvalidateLayout();
			base.OnResize(e);
		}

		protected override void OnFontChanged(EventArgs e)
		{
			InvalidateLayout();
			base.OnFontChanged(e);
		}

		#endregion

		#region ColumnInfo

		internal static List<KeyValuePair<string, string>> ParsePairs(string s)
		{
			var result = new List<KeyValuePair<string, string>>();
			foreach (string part in s.Split(';'))
			{
				int i = part.IndexOf(':');
				if (i <= 0) continue;
				string v = part.Substring(i + 1).Trim();
				if (v.Length >= 2 && v[0] == '"' && v[v.Length - 1] == '"') v = v.Substring(1, v.Length - 2);
				result.Add(new KeyValuePair<string, string>(part.Substring(0, i).Trim(), v));
			}
			return result;
		}

		void ParseColumnInfo(string info)
		{
			if (string.IsNullOrEmpty(info)) return;
			int ci = info.IndexOf("Columns:", StringComparison.Ordinal);
			string[] head = (ci >= 0 ? info.Substring(0, ci) : info).Split(',');
			int n;
			if (head.Length > 5 && int.TryParse(head[5].Trim(), out n) && n > 0) cols.DefaultSize = n;
			if (!IsBound && int.TryParse(head[0].Trim(), out n)) cols.Count = n;
			if (head.Length > 1 && int.TryParse(head[1].Trim(), out n)) cols.Fixed = n;
			if (ci < 0) return;
			foreach (string entry in info.Substring(ci + 8).Split('\t'))
			{
				int open = entry.IndexOf('{'), close = entry.LastIndexOf('}');
				int c;
				if (open <= 0 || close < open || !int.TryParse(entry.Substring(0, open).Trim(), out c) || c < 0) continue;
				if (c >= cols.Count) cols.Count = c + 1;
				Column cl = cols[c];
				foreach (var kv in ParsePairs(entry.Substring(open + 1, close - open - 1)))
				{
					switch (kv.Key)
					{
						case "Width": if (int.TryParse(kv.Value, out n)) cl.Width = n; break;
						case "Name": cl.Name = kv.Value; break;
						case "Caption": cl.Caption = kv.Value; break;
						case "Visible": cl.Visible = !string.Equals(kv.Value, "False", StringComparison.OrdinalIgnoreCase); break;
						case "DataType": cl.DataType = Type.GetType(kv.Value, false) ?? cl.DataType; break;
						case "Format": cl.Format = kv.Value; break;
						case "TextAlign":
						case "BackColor":
						case "ForeColor":
							if (cl.Style == null) cl.Style = styles.Add("Column" + c + "_" + GetHashCode());
							cl.Style.ParseElement(kv.Key, kv.Value);
							break;
					}
				}
			}
		}

		#endregion

		#region Selection

		public int Row
		{
			get { return row; }
			set { Select(value, col, value, colSel < 0 ? col : colSel, false); }
		}
		public int Col
		{
			get { return col; }
			set { Select(row, value, rowSel, value, false); }
		}
		public int RowSel
		{
			get { return rowSel; }
			set { Select(row < 0 ? value : row, col, value, colSel, false); }
		}

		public CellRange Selection { get { return new CellRange(row, col, rowSel, colSel); } }

		public void Select(CellRange range) { Select(range.r1, range.c1, range.r2, range.c2, false); }
		public void Select(int row, int col) { Select(row, col, row, col, true); }
		public void Select(int row, int col, bool show) { Select(row, col, row, col, show); }
		public void Select(int row, int col, int rowSel, int colSel, bool show)
		{
			bool flags = false;
			if (selectionMode == SelectionModeEnum.ListBox)
			{
				int top = Math.Min(row, rowSel), bottom = Math.Max(row, rowSel);
				foreach (Row r in rows.List)
				{
					bool sel = r.index >= rows.Fixed && r.index >= top && r.index <= bottom && row >= 0;
					if (r.selected != sel) { r.selected = sel; flags = true; }
				}
			}
			SetSelection(row, col, rowSel, colSel, show, flags);
		}

		void SetSelection(int r, int c, int rs, int cs, bool show, bool forceSelChange)
		{
			EndEditing(true);
			r = Math.Max(-1, Math.Min(r, rows.Count - 1));
			rs = Math.Max(-1, Math.Min(rs, rows.Count - 1));
			c = Math.Max(-1, Math.Min(c, cols.Count - 1));
			cs = Math.Max(-1, Math.Min(cs, cols.Count - 1));
			var old = Selection;
			int oldRow = row, oldCol = col;
			row = r; col = c; rowSel = rs; colSel = cs;
			if (show && r >= 0) ShowCell(r, c < 0 ? cols.Fixed : c);
			Invalidate();
			RaiseSelectionEvents(old, oldRow, oldCol, forceSelChange);
		}

		void RaiseSelectionEvents(CellRange old, int oldRow, int oldCol, bool forceSelChange)
		{
			var now = Selection;
			if (oldRow != row || oldCol != col)
			{
				if (AfterRowColChange != null)
					AfterRowColChange(this, new RangeEventArgs(new CellRange(row, col, row, col)));
			}
			if (forceSelChange || !old.Same(now))
			{
				if (SelChange != null) SelChange(this, EventArgs.Empty);
				if (AfterSelChange != null) AfterSelChange(this, new RangeEventArgs(now));
			}
		}

		/// <summary>The cursor and selection stay on their rows when a row is inserted (n = 1) or
		/// removed (n = -1) at index above them.</summary>
		internal void ShiftSelection(int index, int n)
		{
			if (row > index || (row == index && n > 0)) row += n;
			if (rowSel > index || (rowSel == index && n > 0)) rowSel += n;
		}

		void ClampSelection()
		{
			int r = row, rs = rowSel, c = col, cs = colSel;
			int lastRow = rows.Count > rows.Fixed ? rows.Count - 1 : -1;
			int lastCol = cols.Count - 1;
			if (r >= rows.Count) r = lastRow;
			if (rs >= rows.Count) rs = lastRow;
			// a grid with scrollable rows has a cursor: rows added under none put it on the first of them, in the first scrollable column
			if (r < 0 && lastRow >= 0) { r = rs = rows.Fixed; if (c < cols.Fixed && cols.Fixed <= lastCol) c = cs = cols.Fixed; }
			if (c >= cols.Count) c = lastCol;
			if (cs >= cols.Count) cs = lastCol;
			if (r != row || rs != rowSel || c != col || cs != colSel)
			{
				var old = Selection;
				int oldRow = row, oldCol = col;
				row = r; rowSel = rs; col = c; colSel = cs;
				RaiseSelectionEvents(old, oldRow, oldCol, false);
			}
		}

		bool RowMode { get { return selectionMode == SelectionModeEnum.Row || selectionMode == SelectionModeEnum.RowRange || selectionMode == SelectionModeEnum.ListBox; } }

		internal bool IsRowSelected(Row r)
		{
			if (selectionMode == SelectionModeEnum.ListBox) return r.selected;
			return row >= 0 && r.index >= Math.Min(row, rowSel) && r.index <= Math.Max(row, rowSel);
		}

		internal void SetRowSelected(Row r, bool value)
		{
			if (selectionMode == SelectionModeEnum.ListBox)
			{
				if (r.selected == value) return;
				r.selected = value;
				Invalidate();
				var s = Selection;
				if (SelChange != null) SelChange(this, EventArgs.Empty);
				if (AfterSelChange != null) AfterSelChange(this, new RangeEventArgs(s));
			}
			else if (value)
				Select(r.index, Math.Max(col, cols.Fixed), true);
		}

		internal List<Row> GetSelectedRows()
		{
			var result = new List<Row>();
			foreach (Row r in rows.List)
				if (r.index >= rows.Fixed && IsRowSelected(r)) result.Add(r);
			return result;
		}

		bool IsCellSelected(int r, int c)
		{
			if (r < rows.Fixed || c < cols.Fixed) return false;
			switch (selectionMode)
			{
				case SelectionModeEnum.ListBox:
					return rows[r].selected || r == row;
				case SelectionModeEnum.Row:
				case SelectionModeEnum.RowRange:
					return row >= 0 && r >= Math.Min(row, rowSel) && r <= Math.Max(row, rowSel);
				case SelectionModeEnum.Column:
					return col >= 0 && c >= Math.Min(col, colSel) && c <= Math.Max(col, colSel);
				case SelectionModeEnum.Cell:
					return r == row && c == col;
				default:
					return row >= 0 && col >= 0 && r >= Math.Min(row, rowSel) && r <= Math.Max(row, rowSel) &&
						c >= Math.Min(col, colSel) && c <= Math.Max(col, colSel);
			}
		}

		#endregion

		#region Painting

		CellStyle StyleFor(int r, int c)
		{
			Row rw = rows[r];
			Column cl = cols[c];
			if (rw.Style != null) return rw.Style;
			if (cl.Style != null && r >= rows.Fixed) return cl.Style;
			return r < rows.Fixed || c < cols.Fixed ? styles.Fixed : styles.Normal;
		}

		protected override void OnPaint(PaintEventArgs pe)
		{
			if (!redraw) return;
			EnsureLayout();
			Graphics g = pe.Graphics;
			int b = BorderWidth;
			using (var brush = new SolidBrush(styles.EmptyArea.BackColor))
				g.FillRectangle(brush, ClientRectangle);
			int fr = scrollRowStart, fc = Math.Min(cols.Fixed, cols.Count);
			PaintRegion(g, fr, rows.Count, fc, cols.Count, new Rectangle(b + fixedW, b + fixedH, viewW - fixedW, viewH - fixedH));
			PaintRegion(g, fr, rows.Count, 0, fc, new Rectangle(b, b + fixedH, Math.Min(fixedW, viewW), viewH - fixedH));
			PaintRegion(g, 0, fr, fc, cols.Count, new Rectangle(b + fixedW, b, viewW - fixedW, Math.Min(fixedH, viewH)));
			PaintRegion(g, 0, fr, 0, fc, new Rectangle(b, b, Math.Min(fixedW, viewW), Math.Min(fixedH, viewH)));
			g.ResetClip();
			if (dragActive && dragTarget >= 0)
			{
				int y = dragTarget < rows.Count ? RowY(dragTarget) : RowY(rows.Count - 1) + rowH[rows.Count - 1];
				using (var pen = new Pen(SystemColors.Highlight, 2))
					g.DrawLine(pen, b, y, b + viewW, y);
			}
			if (b > 0)
				ControlPaint.DrawBorder(g, ClientRectangle, SystemColors.ControlDark, ButtonBorderStyle.Solid);
			base.OnPaint(pe);
		}

		void PaintRegion(Graphics g, int r0, int r1, int c0, int c1, Rectangle clip)
		{
			if (clip.Width <= 0 || clip.Height <= 0 || r0 >= r1 || c0 >= c1) return;
			g.SetClip(clip);
			for (int r = r0; r < r1; r++)
			{
				if (rowH[r] == 0) continue;
				int y = RowY(r);
				if (y >= clip.Bottom) { if (r >= scrollRowStart) break; continue; }
				if (y + rowH[r] <= clip.Top) continue;
				Row rw = rows.List[r];
				// In this stub only AllowMergingEnum.Nodes merges anything, by spilling node text
				// over the empty cells to its right. C1FlexGrid also merges cells with equal
				// content under its other settings, such as Free or RestrictRows; those settings
				// draw plain cells here.
				bool merge = allowMerging == AllowMergingEnum.Nodes && rw.isNode;
				for (int c = c0; c < c1; c++)
				{
					if (colW[c] == 0) continue;
					int x = ColX(c);
					if (x >= clip.Right) break;
					int w = colW[c];
					string text = GetDisplayText(r, c);
					int last = c;
					if (merge && text.Length > 0)
					{
						// node text spills over the empty cells to its right
						for (int k = c + 1; k < c1; k++)
						{
							if (colW[k] == 0) { last = k; continue; }
							if (GetDisplayText(r, k).Length > 0 || IsCheckCell(r, k) || (rw.Images != null && rw.Images.ContainsKey(cols[k]))) break;
							w += colW[k];
							last = k;
						}
					}
					if (x + w > clip.Left)
						PaintCell(g, r, c, new Rectangle(x, y, w, rowH[r]), text);
					c = last;
				}
			}
		}

		void PaintCell(Graphics g, int r, int c, Rectangle bounds, string text)
		{
			CellStyle style = StyleFor(r, c);
			if (IsCellSelected(r, c))
			{
				CellStyle sel = r == row && (c == col || (RowMode && selectionMode != SelectionModeEnum.ListBox)) ? styles.Focus : styles.Highlight;
				if (selectionMode == SelectionModeEnum.ListBox && r == row) sel = styles.Focus;
				var s = new CellStyle(null, null, style);
				s.BackColor = sel.BackColor;
				s.ForeColor = sel.ForeColor;
				style = s;
			}
			Row rw = rows.List[r];
			Image img = null;
			if (rw.Images != null) rw.Images.TryGetValue(cols[c], out img);
			var e = new OwnerDrawCellEventArgs(this, g, r, c, style, bounds, text, img);
			if (IsCheckCell(r, c))
			{
				e.IsCheckBox = true;
				object v = GetData(r, c);
				e.Checked = v is bool && (bool)v;
			}
			if (DrawMode == DrawModeEnum.OwnerDraw && OwnerDrawCell != null)
			{
				OwnerDrawCell(this, e);
				if (e.Handled) return;
			}
			DrawCellParts(e, DrawCellFlags.All);
		}

		internal void DrawCellParts(OwnerDrawCellEventArgs e, DrawCellFlags flags)
		{
			Graphics g = e.Graphics;
			CellStyle style = e.Style ?? styles.Normal;
			Rectangle bounds = e.Bounds;
			if ((flags & DrawCellFlags.Background) != 0)
				using (var brush = new SolidBrush(style.BackColor))
					g.FillRectangle(brush, bounds);
			if ((flags & DrawCellFlags.Content) != 0)
				DrawContent(g, e, style, bounds);
			if ((flags & DrawCellFlags.Border) != 0 && style.Border.Style != BorderStyleEnum.None)
				using (var pen = new Pen(style.Border.Color))
				{
					g.DrawLine(pen, bounds.Left, bounds.Bottom - 1, bounds.Right - 1, bounds.Bottom - 1);
					g.DrawLine(pen, bounds.Right - 1, bounds.Top, bounds.Right - 1, bounds.Bottom - 1);
				}
		}

		void DrawContent(Graphics g, OwnerDrawCellEventArgs e, CellStyle style, Rectangle bounds)
		{
			Rectangle rc = Rectangle.FromLTRB(bounds.Left + 2, bounds.Top, bounds.Right - 2, bounds.Bottom - 1);
			int r = e.Row, c = e.Col;
			bool inGrid = r >= 0 && r < rows.Count && c >= 0 && c < cols.Count;
			if (inGrid && c == tree.Column && rows.List[r].isNode)
			{
				Row rw = rows.List[r];
				int x = bounds.Left + 2 + rw.level * tree.Indent;
				int mid = bounds.Top + bounds.Height / 2;
				// Only the Symbols flag is drawn in this stub, as a plus/minus box. C1FlexGrid
				// also draws the outline connector lines when the tree style includes Lines; here
				// those flags are ignored.
				if ((tree.Style & TreeStyleFlags.Symbols) != 0 && HasDescendants(rw))
				{
					var box = new Rectangle(x, mid - 4, 8, 8);
					using (var pen = new Pen(tree.LineColor))
					{
						g.FillRectangle(Brushes.White, box);
						g.DrawRectangle(pen, box);
						g.DrawLine(Pens.Black, x + 2, mid, x + 6, mid);
						if (rw.collapsed) g.DrawLine(Pens.Black, x + 4, mid - 2, x + 4, mid + 2);
					}
				}
				x += 12;
				if (rw.nodeImage != null)
				{
					int h = Math.Min(rw.nodeImage.Height, bounds.Height);
					int w = rw.nodeImage.Height == 0 ? 0 : rw.nodeImage.Width * h / rw.nodeImage.Height;
					g.DrawImage(rw.nodeImage, new Rectangle(x, mid - h / 2, w, h));
					x += w + 2;
				}
				rc = Rectangle.FromLTRB(Math.Min(x, rc.Right), rc.Top, rc.Right, rc.Bottom);
			}
			if (e.Image != null)
			{
				int h = Math.Min(e.Image.Height, bounds.Height);
				int w = e.Image.Height == 0 ? 0 : e.Image.Width * h / e.Image.Height;
				g.DrawImage(e.Image, new Rectangle(rc.Left, bounds.Top + (bounds.Height - h) / 2, w, h));
				rc = Rectangle.FromLTRB(Math.Min(rc.Left + w + 2, rc.Right), rc.Top, rc.Right, rc.Bottom);
			}
			if (e.IsCheckBox)
			{
				int s = Math.Min(13, bounds.Height - 2);
				var box = new Rectangle(bounds.Left + (bounds.Width - s) / 2, bounds.Top + (bounds.Height - s) / 2, s, s);
				ControlPaint.DrawCheckBox(g, box, (e.Checked ? ButtonState.Checked : ButtonState.Normal) | ButtonState.Flat);
				return;
			}
			if (string.IsNullOrEmpty(e.Text) || rc.Width <= 0) return;
			TextAlignEnum align = style.TextAlign;
			using (var sf = new StringFormat(StringFormatFlags.NoWrap))
			{
				sf.Trimming = StringTrimming.EllipsisCharacter;
				int a = (int)align;
				if (a >= (int)TextAlignEnum.GeneralTop)
				{
					object v = inGrid && r >= rows.Fixed ? GetData(r, c) : null;
					bool number = v != null && !(v is string) && !(v is bool) && !(v is DateTime) && v is IConvertible && !(v is DBNull);
					sf.Alignment = number ? StringAlignment.Far : StringAlignment.Near;
					a -= (int)TextAlignEnum.GeneralTop;
				}
				else
				{
					sf.Alignment = a < 3 ? StringAlignment.Near : a < 6 ? StringAlignment.Center : StringAlignment.Far;
					a %= 3;
				}
				sf.LineAlignment = a == 0 ? StringAlignment.Near : a == 1 ? StringAlignment.Center : StringAlignment.Far;
				if (style.TextEffect == TextEffectEnum.Inset)
				{
					var shadow = new RectangleF(rc.X + 1, rc.Y + 1, rc.Width, rc.Height);
					g.DrawString(e.Text, style.Font, Brushes.White, shadow, sf);
				}
				using (var brush = new SolidBrush(style.ForeColor))
					g.DrawString(e.Text, style.Font, brush, rc, sf);
				if (ShowSort && inGrid && r < rows.Fixed && sortCol != null && cols.List[c] == sortCol && r == rows.Fixed - 1)
				{
					int x = bounds.Right - 10, y = bounds.Top + bounds.Height / 2;
					Point[] tri = sortDir == ListSortDirection.Ascending
						? new[] { new Point(x, y + 2), new Point(x + 6, y + 2), new Point(x + 3, y - 2) }
						: new[] { new Point(x, y - 2), new Point(x + 6, y - 2), new Point(x + 3, y + 2) };
					g.FillPolygon(SystemBrushes.ControlDark, tri);
				}
			}
		}

		#endregion

		#region Sorting

		void Sort(int c)
		{
			Column cl = cols[c];
			var dir = sortCol == cl && sortDir == ListSortDirection.Ascending ? ListSortDirection.Descending : ListSortDirection.Ascending;
			var e = new SortColEventArgs(c, dir);
			if (BeforeSort != null) BeforeSort(this, e);
			if (e.Cancel) return;
			if (IsBound)
			{
				if (cl.Prop == null || bindingList == null || !bindingList.SupportsSorting) return;
				sortCol = cl;
				sortDir = dir;
				bindingList.ApplySort(cl.Prop, dir);   // the list's Reset rebuilds the rows
			}
			else
			{
				foreach (Row r in rows.List) if (r.isNode) return;
				sortCol = cl;
				sortDir = dir;
				var data = rows.List.GetRange(rows.Fixed, rows.Count - rows.Fixed);
				var keys = new Dictionary<Row, object>();
				foreach (Row r in data) keys[r] = GetData(r.index, c);
				var order = new List<Row>(data);
				Comparison<Row> cmp = (x, y) =>
				{
					int res = CompareValues(keys[x], keys[y]);
					if (res == 0) res = order.IndexOf(x).CompareTo(order.IndexOf(y));
					return dir == ListSortDirection.Ascending ? res : -res;
				};
				data.Sort(cmp);
				rows.List.RemoveRange(rows.Fixed, data.Count);
				rows.List.AddRange(data);
				RowsChanged();
			}
			Invalidate();
			if (AfterSort != null) AfterSort(this, new SortColEventArgs(c, dir));
		}

		static int CompareValues(object a, object b)
		{
			bool na = a == null || a is DBNull, nb = b == null || b is DBNull;
			if (na || nb) return na == nb ? 0 : na ? -1 : 1;
			try { return Comparer.Default.Compare(a, b); }
			catch (ArgumentException) { return string.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCulture); }
		}

		#endregion

		#region Editing

		void StartEditing(int r, int c, string initial)
		{
			if (!AllowEditing || r < rows.Fixed || c < cols.Fixed || r >= rows.Count || c >= cols.Count) return;
			Column cl = cols[c];
			if (cl.Prop != null && rows[r].DataIndex >= 0 && cl.Prop.IsReadOnly) return;
			var e = new RowColEventArgs(r, c);
			if (BeforeEdit != null) BeforeEdit(this, e);
			if (e.Cancel) return;
			e = new RowColEventArgs(r, c);
			if (StartEdit != null) StartEdit(this, e);
			if (e.Cancel) return;
			if (IsCheckCell(r, c))
			{
				object v = GetData(r, c);
				SetData(r, c, !(v is bool && (bool)v));
				if (AfterEdit != null) AfterEdit(this, new RowColEventArgs(r, c));
				return;
			}
			ShowCell(r, c);
			Rectangle rect = GetCellRect(r, c);
			// In this stub every non-check cell is edited in a plain TextBox. C1FlexGrid picks its
			// editor from the column, for example a drop-down list from ComboList or a date picker
			// for DateTime data.
			editor = new TextBox { BorderStyle = System.Windows.Forms.BorderStyle.None, Font = StyleFor(r, c).Font };
			editor.Bounds = new Rectangle(rect.X + 1, rect.Y + 1, Math.Max(10, rect.Width - 2), Math.Max(10, rect.Height - 2));
			editor.Text = initial ?? GetDisplayText(r, c);
			editRow = r;
			editCol = c;
			editor.KeyDown += EditorKeyDown;
			editor.Leave += delegate { EndEditing(true); };
			Controls.Add(editor);
			editor.Focus();
			if (initial != null) editor.SelectionStart = editor.Text.Length;
			else editor.SelectAll();
		}

		void EditorKeyDown(object sender, KeyEventArgs e)
		{
			switch (e.KeyCode)
			{
				case Keys.Enter: e.Handled = e.SuppressKeyPress = true; EndEditing(true); Focus(); break;
				case Keys.Escape: e.Handled = e.SuppressKeyPress = true; EndEditing(false); Focus(); break;
				case Keys.Up:
				case Keys.Down:
					e.Handled = true;
					int r = editRow, c = editCol;
					EndEditing(true);
					Focus();
					int next = NextVisibleRow(r, e.KeyCode == Keys.Up ? -1 : 1);
					if (next >= 0) Select(next, c, true);
					break;
			}
		}

		void EndEditing(bool commit)
		{
			if (editor == null) return;
			TextBox box = editor;
			int r = editRow, c = editCol;
			editor = null;
			editRow = editCol = -1;
			bool changed = false;
			if (commit && r < rows.Count && c < cols.Count)
			{
				Type t = GetCellDataType(r, c) ?? typeof(string);
				object value;
				string text = box.Text;
				if (text.Length == 0 && t != typeof(string))
				{
					value = null;
					changed = true;
				}
				else if (TryConvert(text, t, out value))
					changed = true;
				if (changed)
					SetData(r, c, value);
			}
			bool hadFocus = box.Focused;
			Controls.Remove(box);
			box.Dispose();
			if (hadFocus) Focus();
			Invalidate();
			if (changed && AfterEdit != null) AfterEdit(this, new RowColEventArgs(r, c));
		}

		#endregion

		#region Mouse and keyboard

		protected override void OnMouseDown(MouseEventArgs e)
		{
			var before = new BeforeMouseDownEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta);
			if (BeforeMouseDown != null) BeforeMouseDown(this, before);
			downRow = downCol = -1;
			if (!before.Cancel)
			{
				if (editor != null) EndEditing(true);
				if (CanFocus && !ContainsFocus) Focus();
				if (e.Button == MouseButtons.Left) LeftDown(e);
			}
			base.OnMouseDown(e);
		}

		void LeftDown(MouseEventArgs e)
		{
			HitTestInfo ht = HitTest(e.X, e.Y);
			downPoint = e.Location;
			int r = ht.Row, c = ht.Column;
			// column resizing at the right edge of a header cell
			int rc = ResizeColAt(e.X, e.Y);
			if (rc >= 0)
			{
				resizeCol = rc;
				resizeStartX = e.X;
				resizeStartW = colW[rc];
				return;
			}
			if (r < 0 || c < 0) return;
			downRow = r;
			downCol = c;
			if (r < rows.Fixed)
			{
				// header: sorting happens on mouse up; in column mode the click selects the column
				if (selectionMode == SelectionModeEnum.Column && c >= cols.Fixed && rows.Count > rows.Fixed)
					SetSelection(rows.Fixed, c, rows.Count - 1, c, false, false);
				return;
			}
			if (c < cols.Fixed)
			{
				// Only row dragging exists in this stub. AllowDraggingEnum.Columns, and the column
				// half of Both, move nothing here, whereas C1FlexGrid lets the user drag columns
				// to new positions under those settings.
				if (AllowDragging == AllowDraggingEnum.Rows || AllowDragging == AllowDraggingEnum.Both)
					dragRow = r;
				Select(r, cols.Fixed < cols.Count ? cols.Fixed : c, r, RowMode ? cols.Count - 1 : c, false);
				return;
			}
			Row rw = rows[r];
			if (OnTreeButton(r, c, e.X))
			{
				SetCollapsed(rw, !rw.collapsed, true);
				return;
			}
			if (selectionMode == SelectionModeEnum.ListBox)
			{
				bool flags = false;
				if ((ModifierKeys & Keys.Control) != 0)
				{
					rw.selected = !rw.selected;
					flags = true;
					SetSelection(r, c, r, c, false, flags);
				}
				else if ((ModifierKeys & Keys.Shift) != 0 && row >= rows.Fixed)
					Select(row, col, r, c, false);
				else
					Select(r, c, r, c, false);
			}
			else if ((ModifierKeys & Keys.Shift) != 0 && row >= rows.Fixed && selectionMode != SelectionModeEnum.Row && selectionMode != SelectionModeEnum.Cell)
				SetSelection(row, col, r, c, false, false);
			else
				SetSelection(r, c, r, c, false, false);
			ShowCell(r, c);
			if (IsCheckCell(r, c))
				StartEditing(r, c, null);
		}

		int ResizeColAt(int x, int y)
		{
			// Only column edges in the header rows are resize handles here, so AllowResizing Rows
			// gives no row resizing, and Both resizes only columns. C1FlexGrid also lets row
			// heights be dragged under Rows or Both.
			if (AllowResizing != AllowResizingEnum.Columns && AllowResizing != AllowResizingEnum.Both) return -1;
			EnsureLayout();
			int r = RowAt(y);
			if (r < 0 || r >= rows.Fixed) return -1;
			for (int c = 0; c < cols.Count; c++)
			{
				if (colW[c] == 0) continue;
				int right = ColX(c) + colW[c];
				if (Math.Abs(x - right) <= 3) return c;
			}
			return -1;
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			if (resizeCol >= 0)
			{
				cols[resizeCol].Width = Math.Max(4, resizeStartW + e.X - resizeStartX);
			}
			else if (e.Button == MouseButtons.Left && dragRow >= 0)
			{
				Size ds = SystemInformation.DragSize;
				if (!dragActive && (Math.Abs(e.X - downPoint.X) > ds.Width || Math.Abs(e.Y - downPoint.Y) > ds.Height))
				{
					var args = new DragRowColEventArgs(dragRow, -1);
					if (BeforeDragRow != null) BeforeDragRow(this, args);
					if (args.Cancel) dragRow = -1;
					else dragActive = true;
				}
				if (dragActive)
				{
					int r = RowAt(e.Y);
					dragTarget = r < rows.Fixed ? (e.Y < BorderWidth + fixedH ? rows.Fixed : rows.Count) : r;
					Invalidate();
				}
			}
			else if (e.Button == MouseButtons.Left && downRow >= rows.Fixed && downCol >= cols.Fixed &&
				(selectionMode == SelectionModeEnum.RowRange || selectionMode == SelectionModeEnum.CellRange))
			{
				HitTestInfo ht = HitTest(e.X, e.Y);
				if (ht.Row >= rows.Fixed && ht.Column >= cols.Fixed && (ht.Row != rowSel || ht.Column != colSel))
					SetSelection(row, col, ht.Row, ht.Column, false, false);
			}
			else
			{
				Cursor want = ResizeColAt(e.X, e.Y) >= 0 ? Cursors.VSplit : Cursors.Default;
				if (Cursor != want) Cursor = want;
			}
			TrackHover(e.X, e.Y);
			base.OnMouseMove(e);
		}

		void TrackHover(int x, int y)
		{
			HitTestInfo ht = HitTest(x, y);
			int r = ht.Type == HitTestTypeEnum.None ? -1 : ht.Row, c = ht.Type == HitTestTypeEnum.None ? -1 : ht.Column;
			if (r == hoverRow && c == hoverCol) return;
			int oldR = hoverRow, oldC = hoverCol;
			hoverRow = r;
			hoverCol = c;
			if (oldR >= 0 && oldC >= 0 && MouseLeaveCell != null) MouseLeaveCell(this, new RowColEventArgs(oldR, oldC));
			if (r >= 0 && c >= 0 && MouseEnterCell != null) MouseEnterCell(this, new RowColEventArgs(r, c));
		}

		protected override void OnMouseLeave(EventArgs e)
		{
			if (hoverRow >= 0 && hoverCol >= 0 && MouseLeaveCell != null)
				MouseLeaveCell(this, new RowColEventArgs(hoverRow, hoverCol));
			hoverRow = hoverCol = -1;
			base.OnMouseLeave(e);
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			if (resizeCol >= 0)
				resizeCol = -1;
			else if (dragActive)
			{
				int from = dragRow, to = dragTarget;
				dragActive = false;
				dragRow = dragTarget = -1;
				if (to >= rows.Fixed && to != from && to != from + 1)
				{
					Row moved = rows.List[from];
					rows.List.RemoveAt(from);
					if (to > from) to--;
					rows.List.Insert(to, moved);
					RowsChanged();
					Select(to, Math.Max(col, cols.Fixed), true);
					if (AfterDragRow != null) AfterDragRow(this, new DragRowColEventArgs(to, -1));
				}
				Invalidate();
			}
			else if (e.Button == MouseButtons.Left && downRow >= 0 && downRow < rows.Fixed && downCol >= cols.Fixed &&
				AllowSorting != AllowSortingEnum.None && Math.Abs(e.X - downPoint.X) < 4)
			{
				HitTestInfo ht = HitTest(e.X, e.Y);
				if (ht.Row == downRow && ht.Column == downCol) Sort(downCol);
			}
			dragRow = -1;
			downRow = downCol = -1;
			base.OnMouseUp(e);
		}

		protected override void OnMouseDoubleClick(MouseEventArgs e)
		{
			base.OnMouseDoubleClick(e);
			if (e.Button != MouseButtons.Left) return;
			HitTestInfo ht = HitTest(e.X, e.Y);
			if (ht.Type == HitTestTypeEnum.Cell && !IsCheckCell(ht.Row, ht.Column) && ht.Row == row && ht.Column == col)
				StartEditing(ht.Row, ht.Column, null);
		}

		protected override void OnMouseWheel(MouseEventArgs e)
		{
			EnsureLayout();
			SetScroll(scrollX, scrollY - e.Delta / 120 * 3 * rows.DefaultSize);
			base.OnMouseWheel(e);
		}

		protected override bool IsInputKey(Keys keyData)
		{
			switch (keyData & Keys.KeyCode)
			{
				case Keys.Up: case Keys.Down: case Keys.Left: case Keys.Right:
				case Keys.PageUp: case Keys.PageDown: case Keys.Home: case Keys.End:
					return true;
			}
			return base.IsInputKey(keyData);
		}

		int NextVisibleRow(int r, int dir)
		{
			EnsureLayout();
			for (int i = r + dir; i >= rows.Fixed && i < rows.Count; i += dir)
				if (rowH[i] > 0) return i;
			return -1;
		}

		int NextVisibleCol(int c, int dir)
		{
			EnsureLayout();
			for (int i = c + dir; i >= cols.Fixed && i < cols.Count; i += dir)
				if (colW[i] > 0) return i;
			return -1;
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (e.Handled) return;
			int r = row < rows.Fixed ? rows.Fixed - 1 : row, c = col < cols.Fixed ? NextVisibleCol(cols.Fixed - 1, 1) : col;
			int page = Math.Max(1, (viewH - fixedH) / Math.Max(1, rows.DefaultSize));
			int nr = -1, nc = c;
			switch (e.KeyCode)
			{
				case Keys.Up: nr = NextVisibleRow(r, -1); break;
				case Keys.Down: nr = NextVisibleRow(r, 1); break;
				case Keys.PageUp: for (int i = 0, t = r; i < page && (t = NextVisibleRow(t, -1)) >= 0; i++) nr = t; break;
				case Keys.PageDown: for (int i = 0, t = r; i < page && (t = NextVisibleRow(t, 1)) >= 0; i++) nr = t; break;
				case Keys.Home: if (e.Control) nr = NextVisibleRow(rows.Fixed - 1, 1); else { nr = r; nc = NextVisibleCol(cols.Fixed - 1, 1); } break;
				case Keys.End: if (e.Control) nr = NextVisibleRow(rows.Count, -1); else { nr = r; nc = NextVisibleCol(cols.Count, -1); } break;
				case Keys.Left: nr = r; nc = NextVisibleCol(c, -1); break;
				case Keys.Right: nr = r; nc = NextVisibleCol(c, 1); break;
				case Keys.F2:
					if (row >= rows.Fixed && col >= cols.Fixed) StartEditing(row, col, null);
					e.Handled = true;
					return;
				// Enter and Tab fall through here and do nothing unless an editor is open.
				// C1FlexGrid moves the cursor down on Enter by default.
				default: return;
			}
			e.Handled = true;
			if (nr < rows.Fixed || nc < 0) return;
			bool extend = e.Shift && (selectionMode == SelectionModeEnum.RowRange || selectionMode == SelectionModeEnum.CellRange);
			if (extend) SetSelection(row, col, nr, nc, false, false);
			else Select(nr, nc, true);
			ShowCell(nr, nc);
		}

		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);
			if (e.Handled || row < rows.Fixed || col < cols.Fixed) return;
			if (e.KeyChar == ' ' && IsCheckCell(row, col))
				StartEditing(row, col, null);
			else if (!char.IsControl(e.KeyChar) && !IsCheckCell(row, col))
				StartEditing(row, col, e.KeyChar.ToString());
		}

		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && bindingList != null)
			{
				bindingList.ListChanged -= OnListChanged;
				bindingList = null;
			}
			base.Dispose(disposing);
		}

		#region ISupportInitialize

		/// <summary>
		/// BeginInit is empty in this stub, so nothing is suspended between BeginInit and EndInit.
		/// The only work happens in EndInit, which rebuilds a bound grid's columns and rows when
		/// the source's fields differ from the bound columns.
		/// </summary>
		public void BeginInit() { }
		public void EndInit()
		{
			if (IsBound && SchemaChanged())
			{
				BuildColumns();
				BuildRows();
			}
			InvalidateLayout();
		}

		#endregion

		#region Events

		public event DragRowColEventHandler AfterDragRow;
		public event RowColEventHandler AfterEdit;
		public event RangeEventHandler AfterRowColChange;
		public event RangeEventHandler AfterScroll;
		public event RangeEventHandler AfterSelChange;
		public event SortColEventHandler AfterSort;
		public event RowColEventHandler BeforeCollapse;
		public event DragRowColEventHandler BeforeDragRow;
		public event RowColEventHandler BeforeEdit;
		public event BeforeMouseDownEventHandler BeforeMouseDown;
		public event SortColEventHandler BeforeSort;
		public event RowColEventHandler MouseEnterCell;
		public event RowColEventHandler MouseLeaveCell;
		public event OwnerDrawCellEventHandler OwnerDrawCell;
		public event EventHandler SelChange;
		public event RowColEventHandler StartEdit;

		#endregion
	}
}
