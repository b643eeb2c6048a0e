// Stand-in for ComponentOne's C1FlexGrid (C1.Win.C1FlexGrid), written from the callers in this
// repository: the row/column model (Row, Column, their collections) and outline nodes.
// Fixed rows/columns are ordinary rows/columns 0..Fixed-1 of one index space.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

namespace C1.Win.C1FlexGrid
{
	public abstract class RowCol
	{
		internal C1FlexGrid Grid;
		internal int index = -1;
		bool visible = true;
		CellStyle style;
		Type dataType;

		/// <summary>Position in the grid (live: follows inserts, removes and moves).</summary>
		public int Index { get { return index; } }
		public bool Visible { get { return visible; } set { visible = value; Grid.InvalidateLayout(); } }
		public CellStyle Style { get { return style; } set { style = value; Grid.Invalidate(); } }
		public Type DataType { get { return dataType; } set { dataType = value; } }
		public object UserData { get; set; }
	}

	public class Row : RowCol
	{
		internal Dictionary<Column, object> Cells;
		internal Dictionary<Column, Image> Images;
		internal int DataIndex = -1;       // list position of the bound item, -1 = unbound row
		internal bool IsSubtotal;
		internal bool isNode, collapsed, selected, hidden;
		internal int level;
		internal Image nodeImage;
		Node node;

		internal Row(C1FlexGrid grid) { Grid = grid; }

		public object this[int col] { get { return Grid.GetData(index, col); } set { Grid.SetData(index, col, value); } }
		public object this[string colName] { get { return Grid[index, colName]; } set { Grid[index, colName] = value; } }

		/// <summary>The bound list item of this row (a DataRowView for DataTable sources), else null.</summary>
		public object DataSource { get { return Grid.GetDataItem(this); } }

		public bool IsNode
		{
			get { return isNode; }
			set { isNode = value; Grid.InvalidateLayout(); }
		}
		/// <summary>The node of a node row (always the same object), null for an ordinary row.</summary>
		public Node Node
		{
			get
			{
				if (!isNode) return null;
				if (node == null) node = new Node(this);
				return node;
			}
		}
		public bool Selected { get { return Grid.IsRowSelected(this); } set { Grid.SetRowSelected(this, value); } }
		/// <summary>Top of the row in grid content coordinates (not scrolled).</summary>
		public int Top { get { return Grid.GetRowTop(index); } }
	}

	public class Column : RowCol
	{
		internal PropertyDescriptor Prop;  // bound property, null for unbound columns
		internal string caption;
		int width = -1;
		string name;

		internal Column(C1FlexGrid grid) { Grid = grid; }

		public string Name { get { return name; } set { name = value; } }
		/// <summary>Header text (the value of fixed row 0).</summary>
		public string Caption { get { return caption; } set { caption = value; Grid.Invalidate(); } }
		public int Width
		{
			get { return width < 0 ? Grid.Cols.DefaultSize : width; }
			set { width = value; Grid.InvalidateLayout(); }
		}
		internal bool WidthSet { get { return width >= 0; } }
		public string Format { get; set; }
		/// <summary>Left of the column in grid content coordinates (not scrolled).</summary>
		public int Left { get { return Grid.GetColLeft(index); } }
		public void Move(int newIndex) { Grid.Cols.MoveColumn(this, newIndex); }
	}

	public class RowCollection : IEnumerable
	{
		readonly C1FlexGrid grid;
		internal readonly List<Row> List = new List<Row>();
		readonly bool snapshot;
		int fixedCount = 1, defaultSize = 17;

		internal RowCollection(C1FlexGrid grid) { this.grid = grid; }
		internal RowCollection(C1FlexGrid grid, List<Row> rows) { this.grid = grid; List = rows; snapshot = true; }

		public Row this[int index] { get { return List[index]; } }
		public IEnumerator GetEnumerator() { return List.GetEnumerator(); }

		public int Count
		{
			get { return List.Count; }
			set
			{
				if (snapshot || value < 0 || value == List.Count) return;
				// A bound grid takes its data rows from the list.
				if (grid.IsBound && value >= fixedCount) return;
				while (List.Count > value) List.RemoveAt(List.Count - 1);
				while (List.Count < value) List.Add(new Row(grid));
				if (fixedCount > value) fixedCount = value;
				grid.RowsChanged();
			}
		}
		public int Fixed
		{
			get { return fixedCount; }
			set
			{
				value = Math.Max(0, value);
				if (grid.IsBound)
				{
					// bound data stays below the fixed rows: add/remove unbound rows at the top
					while (fixedCount < value) { List.Insert(0, new Row(grid)); fixedCount++; }
					while (fixedCount > value && List.Count > 0 && List[0].DataIndex < 0) { List.RemoveAt(0); fixedCount--; }
					fixedCount = value;
				}
				else
					fixedCount = Math.Min(value, List.Count);
				grid.RowsChanged();
			}
		}
		/// <summary>Rows below the fixed ones that do not scroll.</summary>
		public int Frozen { get { return frozen; } set { frozen = Math.Max(0, value); grid.InvalidateLayout(); } }
		int frozen;
		/// <summary>Row height.</summary>
		public int DefaultSize { get { return defaultSize; } set { defaultSize = value; grid.InvalidateLayout(); } }

		public RowCollection Selected { get { return new RowCollection(grid, grid.GetSelectedRows()); } }

		public Row Add() { return Insert(List.Count); }
		internal Row Insert(int index)
		{
			var r = new Row(grid);
			List.Insert(index, r);
			if (index < fixedCount) fixedCount++;
			grid.ShiftSelection(index, 1);
			grid.RowsChanged();
			return r;
		}
		public Node InsertNode(int index, int level)
		{
			Row r = Insert(index);
			r.isNode = true;
			r.level = level;
			return r.Node;
		}
		public void Remove(int index)
		{
			List.RemoveAt(index);
			if (index < fixedCount) fixedCount--;
			grid.ShiftSelection(index, -1);
			grid.RowsChanged();
		}
		internal void RemoveRange(int index, int count)
		{
			for (int i = 0; i < count; i++) Remove(index);
		}
		internal void Renumber() { for (int i = 0; i < List.Count; i++) List[i].index = i; }
	}

	public class ColumnCollection : IEnumerable
	{
		readonly C1FlexGrid grid;
		internal readonly List<Column> List = new List<Column>();
		int fixedCount = 1;
		internal int DefaultSize = 85;

		internal ColumnCollection(C1FlexGrid grid) { this.grid = grid; }

		public Column this[int index] { get { return List[index]; } }
		/// <summary>Column by Name, null when there is none.</summary>
		public Column this[string name] { get { int i = IndexOf(name); return i < 0 ? null : List[i]; } }
		public IEnumerator GetEnumerator() { return List.GetEnumerator(); }

		public int Count
		{
			get { return List.Count; }
			set
			{
				if (value < 0 || value == List.Count) return;
				while (List.Count > value) List.RemoveAt(List.Count - 1);
				while (List.Count < value) List.Add(new Column(grid));
				if (fixedCount > value) fixedCount = value;
				grid.ColsChanged();
			}
		}
		public int Fixed
		{
			get { return fixedCount; }
			set
			{
				value = Math.Max(0, value);
				if (grid.IsBound)
				{
					// bound columns start right after the fixed (unbound) columns
					while (fixedCount < value) { List.Insert(0, new Column(grid)); fixedCount++; }
					while (fixedCount > value && List.Count > 0 && List[0].Prop == null) { List.RemoveAt(0); fixedCount--; }
					fixedCount = value;
				}
				else
					fixedCount = Math.Min(value, List.Count);
				grid.ColsChanged();
			}
		}

		public Column Add()
		{
			var c = new Column(grid);
			List.Add(c);
			grid.ColsChanged();
			return c;
		}
		public int IndexOf(string name)
		{
			for (int i = 0; i < List.Count; i++)
				if (List[i].Name != null && string.Equals(List[i].Name, name, StringComparison.OrdinalIgnoreCase))
					return i;
			return -1;
		}
		internal void MoveColumn(Column c, int newIndex)
		{
			List.Remove(c);
			newIndex = Math.Max(0, Math.Min(newIndex, List.Count));
			List.Insert(newIndex, c);
			grid.ColsChanged();
		}
		internal void Renumber() { for (int i = 0; i < List.Count; i++) List[i].index = i; }
	}

	/// <summary>Outline node of a node row. A node's descendants are the rows after it up to the
	/// next node of the same or a lower level; ordinary rows count as the deepest level.</summary>
	public class Node
	{
		readonly Row row;
		internal Node(Row row) { this.row = row; }

		C1FlexGrid Grid { get { return row.Grid; } }
		public Row Row { get { return row; } }
		public int Level { get { return row.level; } set { row.level = value; Grid.InvalidateLayout(); } }
		public Image Image { get { return row.nodeImage; } set { row.nodeImage = value; Grid.Invalidate(); } }

		public bool Collapsed
		{
			get { return row.collapsed; }
			set { Grid.SetCollapsed(row, value, false); }
		}
		public bool Expanded { get { return !Collapsed; } set { Collapsed = !value; } }

		/// <summary>Number of direct child nodes.</summary>
		public int Children
		{
			get
			{
				int n = 0;
				int end = EndIndex();
				for (int i = row.index + 1; i < end; i++)
					if (IsChild(Grid.Rows.List[i])) n++;
				return n;
			}
		}

		/// <summary>Index after the last descendant row.</summary>
		internal int EndIndex()
		{
			var list = Grid.Rows.List;
			int i = row.index + 1;
			while (i < list.Count && (!list[i].isNode || list[i].level > row.level)) i++;
			return i;
		}

		bool IsChild(Row r)
		{
			if (!r.isNode || r.level <= row.level) return false;
			var parent = Grid.ParentNodeRow(r);
			return parent == row;
		}

		public Node GetNode(NodeTypeEnum type)
		{
			switch (type)
			{
				case NodeTypeEnum.Parent:
					Row p = Grid.ParentNodeRow(row);
					return p == null ? null : p.Node;
				case NodeTypeEnum.FirstChild:
				case NodeTypeEnum.LastChild:
					Node found = null;
					int end = EndIndex();
					for (int i = row.index + 1; i < end; i++)
					{
						Row r = Grid.Rows.List[i];
						if (!IsChild(r)) continue;
						found = r.Node;
						if (type == NodeTypeEnum.FirstChild) break;
					}
					return found;
			}
			return null;
		}

		/// <summary>Adds a child node; its text goes into the tree column.</summary>
		public Node AddNode(NodeTypeEnum position, object data)
		{
			int index = position == NodeTypeEnum.FirstChild ? row.index + 1 : EndIndex();
			Node n = Grid.Rows.InsertNode(index, row.level + 1);
			Grid.SetData(n.Row.index, Math.Max(0, Grid.Tree.Column), data);
			return n;
		}

		/// <summary>Removes the node row with all its descendants.</summary>
		public void RemoveNode()
		{
			int start = row.index;
			Grid.Rows.RemoveRange(start, EndIndex() - start);
		}

		public void Select()
		{
			Grid.Select(row.index, Math.Max(Grid.Col, Grid.Cols.Fixed), true);
		}
	}
}
