/*
 * Lets the user manage their own customizable reports for one table and choose which of the
 * table's fields each report shows, and in what order. The left grid lists the reports returned by
 * a stored procedure. Selecting a row stores its key in _codReport, which every other action
 * reads. That selection then loads the report's name and shared flag into the text box and
 * checkbox, and its fields into gridColumns. Each edit writes to the database at once through
 * CreateSqlCommand on the caller's connection, then reloads the affected grid. _changeInternal
 * keeps the change handlers from writing back values that the code itself puts into the controls.
 */
namespace GaldaTix.Internal
{
	using System;
	using System.ComponentModel;
	using System.Data;
	using System.Drawing;
	using System.Windows.Forms;
	using System.Data.SqlClient;
	using C1.Win.C1FlexGrid;

	/// <summary>
	/// Настройка полей списка документов
	/// </summary>
	public class НастройкаПолейСпискаДокументовForm : System.Windows.Forms.Form
	{
		private C1.Win.C1FlexGrid.C1FlexGrid gridReports;
		private ImageList images;
		private System.Windows.Forms.SplitContainer splitContainer1;
		private C1.Win.C1FlexGrid.C1FlexGrid gridColumns;
		private System.Windows.Forms.Button btnDefaultSettings;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.CheckBox cbxSharedReport;
		private System.Windows.Forms.TextBox txtReportName;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button btnDeleteReport;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.Button btnCloseForm;
		private System.Windows.Forms.Button btnCopyReport;
		private System.Windows.Forms.Label label3;

		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Supplied by the caller and used by every command. SqlDataAdapter.Fill opens and closes a
		/// closed connection on its own, but the ExecuteNonQuery calls need it to be open already.
		/// </summary>
		private SqlConnection _cnn;
		/// <summary>
		/// Sent as the Справочник parameter to the report list, field list and delete procedures.
		/// </summary>
		private string _tablename;

		/// <summary>
		/// Row whose fixed cell is under the mouse, or -1 when there is none. DrawFixedRowCell
		/// paints the drag image instead of the order number for this row.
		/// </summary>
		private int _hoverRow = -1;
		/// <summary>
		/// Key of the selected report, or -1 when nothing is selected. FillGridColumns,
		/// SetReportSharedAndName, DeleteCurrentReport and the copy handler all return early on -1.
		/// </summary>
		private int _codReport = -1;
		/// <summary>
		/// True while code is filling txtReportName or cbxSharedReport, or saving a name. Their
		/// change handlers skip their database writes while it is set.
		/// </summary>
		private bool _changeInternal;
		/// <summary>
		/// Name as last loaded or saved. txtReportName_TextChanged compares against it, so text
		/// that matches causes no update.
		/// </summary>
		private string _reportName;

		public НастройкаПолейСпискаДокументовForm(SqlConnection cnn, string tablename)
			: base()
		{
			if (cnn == null)
			{
				throw new ArgumentNullException("cnn", "Объект соединения к базе равен null");
			}

			// Whitespace-only names are rejected as well; for example, "  " trims to empty.
			if (tablename == string.Empty || tablename.Trim() == string.Empty)
			{
				throw new ArgumentException("Не задано имя таблицы", "tablename");
			}

			_cnn = cnn;
			_tablename = tablename;
			InitializeComponent();
		}

		/// <summary>
		/// Fetches only the current user's reports (Только_пользователя = 1) for the table and
		/// binds them. It then picks which row to select: the row holding the previously selected
		/// key when restoreSelection is true, otherwise row 1.
		/// </summary>
		private void FillGirdReports(bool restoreSelection)
		{
			gridReports.Redraw = false;
			// Copied before the reload so that the search below looks for the report selected
			// before this call.
			int saveCodReport = _codReport;
			using (SqlCommand cmd = CreateSqlCommand("RS_Список_настраиваемых_отчетов_пользователя", CommandType.StoredProcedure))
			{
				SqlParameter par = cmd.Parameters.Add("Справочник", SqlDbType.VarChar, 50);
				par.Direction = ParameterDirection.Input;
				par.Value = _tablename;

				par = cmd.Parameters.Add("Только_пользователя", SqlDbType.Bit);
				par.Direction = ParameterDirection.Input;
				par.Value = 1;

				using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
				{
					DataTable reports = new DataTable();
					adapter.Fill(reports);
					gridReports.DataSource = reports;
				}
			}

			gridReports.Cols["Код отчета"].Visible = false;
			gridReports.Cols["По умолчанию"].Visible = false;
			gridReports.Cols["Шрифт"].Visible = false;
			SetGridReportsColumnsSize();

			// Row 0 is the header, so a count above 1 means at least one report. With 3 reports
			// the count is 4 and the data rows are 1 to 3.
			if (gridReports.Rows.Count > 1)
			{
				int selRow = 1;
				if (restoreSelection)
				{
					for (int i = 1; i < gridReports.Rows.Count; i++)
					{
						// If the key is gone, for example after a delete, selRow stays at 1.
						if ((int)gridReports[i, "Код отчета"] == saveCodReport)
						{
							selRow = i;
							break;
						}
					}
				}

				// This selection raises gridReports_AfterSelChange, which loads the name, shared
				// flag and fields of the chosen report.
				gridReports.Select(selRow, 0, true);
			}

			gridReports.Redraw = true;
			// The copy, delete and restore buttons are enabled only while the list has at least
			// one report.
			btnCopyReport.Enabled = btnDeleteReport.Enabled = btnDefaultSettings.Enabled = gridReports.Rows.Count > 1;
		}

		private void FillGridColumns(bool restoreSelection)
		{
			gridColumns.Redraw = false;

			// Ничего не выбрано
			if (_codReport == -1)
			{
				gridColumns.Redraw = true;
				return;
			}

			// Remembered before the reload so that restoreSelection can return to the same row
			// index.
			int selrow = gridColumns.Selection.r1;

			using (SqlCommand cmd = CreateSqlCommand("RS_Список_полей_отчетов_по_справочнику", CommandType.StoredProcedure))
			{
				SqlParameter par = cmd.Parameters.Add("Справочник", SqlDbType.VarChar, 50);
				par.Direction = ParameterDirection.Input;
				par.Value = _tablename;
				par = cmd.Parameters.Add("Код_отчета", SqlDbType.Int);
				par.Direction = ParameterDirection.Input;
				par.Value = _codReport;

				using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
				{
					DataTable columns = new DataTable();
					adapter.Fill(columns);
					// Cells are filled directly rather than bound, so the grid's fixed column 0
					// stays in front of the data columns.
					LoadDataTableToGrid(gridColumns, columns);
				}
			}

			// Очередность is hidden because DrawFixedRowCell paints its value in the fixed column
			// 0 instead.
			gridColumns.Cols["Очередность"].Visible = false;
			gridColumns.Cols["Код поля"].Visible = false;

			SetGridColumnsColumnsSize();

			if (restoreSelection)
			{
				// Steps back when the reload left fewer rows. For example, selrow 7 with a count
				// of 6 becomes 5. With no data rows it stops at the header row 0.
				while (selrow > gridColumns.Rows.Count - 1 && selrow > 0)
				{
					selrow -= 1;
				}

				gridColumns.Select(selrow, 0, true);
			}

			gridColumns.Redraw = true;
		}

		private void SetGridReportsColumnsSize()
		{
			gridReports.Redraw = false;
			// Splits the client width evenly between the two visible columns; a width of 346 gives
			// 173 each.
			int width = gridReports.ClientSize.Width / 2;
			gridReports.Cols[0].Width = width;
			gridReports.Cols[1].Width = width;
			gridReports.Redraw = true;
		}

		private void SetGridColumnsColumnsSize()
		{
			// A resize before the first load (the form scaling itself) finds no named columns yet.
			if (gridColumns.Cols["Выбор"] == null)
			{
				return;
			}

			gridColumns.Redraw = false;
			gridColumns.Cols[0].Width = 40;
			gridColumns.Cols["Выбор"].Width = 40;
			// The fixed column and the checkbox take 40 each and the name gets the rest. A client
			// width of 330 leaves 250 for the name.
			gridColumns.Cols["Наименование"].Width = gridColumns.ClientSize.Width - 80;
			gridColumns.Redraw = true;
		}

		/// <summary>
		/// Resizes the grid to its fixed rows and columns plus the table's size. It copies each
		/// column's type, name and caption, so later code can address cells by names such as
		/// "Выбор" and "Код поля", then copies every value. With one fixed column and 4 table
		/// columns, the count becomes 5 and table column 0 lands in grid column 1.
		/// </summary>
		private void LoadDataTableToGrid(C1FlexGrid grid, DataTable table)
		{
			// Количество колонок и строк
			grid.Rows.Count = grid.Rows.Fixed + table.Rows.Count;
			grid.Cols.Count = grid.Cols.Fixed + table.Columns.Count;

			// Заголовки колонок
			for (int i = 0; i < table.Columns.Count; i++)
			{
				grid.Cols[grid.Cols.Fixed + i].DataType = table.Columns[i].DataType;
				grid.Cols[grid.Cols.Fixed + i].Name = table.Columns[i].ColumnName;
				grid.Cols[grid.Cols.Fixed + i].Caption = table.Columns[i].Caption;

				// Данные
				for (int j = 0; j < table.Rows.Count; j++)
				{
					grid[grid.Rows.Fixed + j, grid.Cols.Fixed + i] = table.Rows[j][i];
				}
			}
		}

		private void SetReportSharedAndName()
		{
			// Returning while _changeInternal is set matters when txtReportName_TextChanged
			// reloads the list. The reselect that follows then does not overwrite the text box the
			// user is typing in.
			if (_codReport == -1 || _changeInternal == true)
			{
				return;
			}

			string sql = string.Format("Select * From [Настраиваемые отчеты] Where [Код отчета]={0}", _codReport);
			using (SqlCommand cmd = CreateSqlCommand(sql, CommandType.Text))
			using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
			using (DataTable dt = new DataTable())
			{
				adapter.Fill(dt);

				_changeInternal = true;
				// Needs the report row to exist, because Rows[0] on an empty result throws.
				// _reportName is set together with the text box so the TextChanged comparison
				// finds them equal.
				_reportName = txtReportName.Text = (string)dt.Rows[0]["Наименование отчета"];
				cbxSharedReport.Checked = (bool)dt.Rows[0]["Общедоступный"];


				_changeInternal = false;
			}
		}

		private void UpdateReportShared(bool shared)
		{
			// The flag is written as 1 or 0 into the bit column.
			string sql = string.Format("UPDATE [Настраиваемые отчеты] SET Общедоступный={0} WHERE [Код отчета]={1}", shared ? 1 : 0, _codReport);
			using (SqlCommand cmd = CreateSqlCommand(sql, CommandType.Text))
			{
				cmd.ExecuteNonQuery();
			}
		}

		private void UpdateReportName(string name)
		{
			string sql = string.Format("UPDATE [Настраиваемые отчеты] SET [Наименование отчета]=@name WHERE [Код отчета]={0}", _codReport);
			using (SqlCommand cmd = CreateSqlCommand(sql, CommandType.Text))
			{
				// The name goes in as a parameter, and a null name is stored as DBNull.
				cmd.Parameters.AddWithValue("@name", (object)name ?? DBNull.Value);
				cmd.ExecuteNonQuery();
			}
			// Updated only after the command runs, so a failed update leaves the old value for the
			// next comparison.
			_reportName = name;
		}

		private SqlCommand CreateSqlCommand(string commandText, CommandType commandType)
		{
			SqlCommand cmd = new SqlCommand(commandText, _cnn);
			cmd.CommandType = commandType;
			// Every command in the form gets this 360-second timeout.
			cmd.CommandTimeout = 360;

			return cmd;
		}

		/// <summary>
		/// Repaints one fixed cell outside the grid's paint cycle, as when the hover row changes.
		/// It builds event arguments with the Fixed style and the cell's rectangle, then hands them
		/// to the painting overload.
		/// </summary>
		private void DrawFixedRowCell(int row, int col)
		{
			using (Graphics g = this.gridColumns.CreateGraphics())
			{
				OwnerDrawCellEventArgs e = new OwnerDrawCellEventArgs(this.gridColumns, g, row, col, this.gridColumns.Styles.Fixed, gridColumns.GetCellRect(row, col), null, null);
				DrawFixedRowCell(e);
			}
		}

		/// <summary>
		/// Draws the cell's default background first, then one of two things on top. The hover row
		/// gets the drag image centred in the cell. Any other row gets centred text: "№" in the
		/// header, or the row's Очередность value, with DBNull shown as empty.
		/// </summary>
		private void DrawFixedRowCell(OwnerDrawCellEventArgs e)
		{
			e.DrawCell();

			string t;
			Bitmap bmp;
			Point pt;
			if (e.Row == _hoverRow)
			{
				bmp = GaldaTix.Internal.Properties.Resources.arr_up_down_14_2;
				pt = e.Bounds.Location;
				// Centres the image; a 40-wide cell with a 14-wide image gives a horizontal offset
				// of 13.
				pt.Offset((e.Bounds.Width - bmp.Width) / 2, (e.Bounds.Height - bmp.Height) / 2);
				e.Graphics.DrawImage(bmp, pt);

				return;
			}

			if (e.Row == 0)
			{
				t = "№";
			}
			else
			{
				t = (Convert.IsDBNull(gridColumns[e.Row, "Очередность"])) ? "" : Convert.ToString(gridColumns[e.Row, "Очередность"]);
			}

			StringFormat fmt = new StringFormat();
			fmt.Alignment = StringAlignment.Center;
			fmt.LineAlignment = StringAlignment.Center;
			using (SolidBrush br = new SolidBrush(e.Style.ForeColor))
			{
				e.Graphics.DrawString(t, e.Style.Font, br, e.Bounds, fmt);
			}
		}

		private void DeleteCurrentReport()
		{
			if (_codReport == -1)
			{
				return;
			}

			// The row index is kept so that the selection can stay at the same position after the
			// deleted report disappears.
			int row = gridReports.Selection.r1;
			using (SqlCommand cmd = CreateSqlCommand("Удаление_настраиваемого_отчета", CommandType.StoredProcedure))
			{
				SqlParameter p = cmd.Parameters.Add("Return", SqlDbType.Int);
				p.Direction = ParameterDirection.ReturnValue;

				p = cmd.Parameters.Add("Справочник", SqlDbType.VarChar, 50);
				p.Direction = ParameterDirection.Input;
				p.Value = _tablename;

				p = cmd.Parameters.Add("Код_отчета", SqlDbType.Int);
				p.Direction = ParameterDirection.Input;
				p.Value = _codReport;

				p = cmd.Parameters.Add("Сообщение", SqlDbType.VarChar, 300);
				p.Direction = ParameterDirection.Output;
				p.Value = "";

				cmd.ExecuteNonQuery();

				// The procedure returns -1 when it refuses, leaving its text in Сообщение. Any
				// other value counts as success and reloads the list.
				if ((int)cmd.Parameters["Return"].Value == -1)
				{
					ErrorBox((string)cmd.Parameters["Сообщение"].Value);
				}
				else
				{
					FillGirdReports(true);
				}
			}

			// Clamps to the new last row. Deleting row 3 of 3 leaves a count of 3, so row 2 is
			// selected.
			while (row > gridReports.Rows.Count - 1 && row > 0)
			{
				row -= 1;
			}

			gridReports.Select(row, 0);
		}

		#region Обработчики событий
		private void НастройкаПолейСпискаДокументовForm_Load(object sender, System.EventArgs e)
		{
			FillGirdReports(false);
		}

		private void btnCloseForm_Click(object sender, EventArgs e)
		{
			this.Close();
		}

		private void btnCopyReport_Click(object sender, EventArgs e)
		{
			if (_codReport == -1)
			{
				return;
			}

			// On success the list reloads with restoreSelection, so the selection stays on the
			// source report, whose key is still in _codReport.
			using (SqlCommand cmd = CreateSqlCommand("Дублирование_настраиваемого_отчета", CommandType.StoredProcedure))
			{
				SqlParameter p = cmd.Parameters.Add("Return", SqlDbType.Int);
				p.Direction = ParameterDirection.ReturnValue;

				p = cmd.Parameters.Add("Код_отчета", SqlDbType.Int);
				p.Direction = ParameterDirection.Input;
				p.Value = _codReport;

				p = cmd.Parameters.Add("Сообщение", SqlDbType.VarChar, 300);
				p.Direction = ParameterDirection.Output;
				p.Value = "";

				cmd.ExecuteNonQuery();

				if ((int)cmd.Parameters["Return"].Value == -1)
				{
					ErrorBox((string)cmd.Parameters["Сообщение"].Value);
					return;
				}
			}

			FillGirdReports(true);
		}

		private void btnDeleteReport_Click(object sender, EventArgs e)
		{
			DeleteCurrentReport();
		}

		private void btnDefaultSettings_Click(object sender, EventArgs e)
		{
			if (MessageBox.Show(this, "Восстановить настройку полей отчета по умолчанию ?", "",
				MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
			{
				return;
			}

			// This procedure's message parameter is named "@Сообщение", and it is read back under
			// that same name.
			using (SqlCommand cmd = CreateSqlCommand("Восстановление_настраиваемого_отчета_по_умолчанию", CommandType.StoredProcedure))
			{
				SqlParameter p = cmd.Parameters.Add("Return", SqlDbType.Int);
				p.Direction = ParameterDirection.ReturnValue;

				p = cmd.Parameters.Add("Код_отчета", SqlDbType.Int);
				p.Direction = ParameterDirection.Input;
				p.Value = _codReport;

				p = cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300);
				p.Direction = ParameterDirection.Output;
				p.Value = "";

				cmd.ExecuteNonQuery();

				if ((int)cmd.Parameters["Return"].Value == -1)
				{
					ErrorBox((string)cmd.Parameters["@Сообщение"].Value);
				}
				else
				{
					// Only the field list changes here; the report list and the name stay as they
					// are.
					FillGridColumns(false);
				}
			}
		}

		private void gridReports_AfterSelChange(object sender, RangeEventArgs e)
		{
			// Ignores selection of the header row, and any selection made while the grid has no
			// data columns yet.
			if (e.NewRange.r1 < 1 || gridReports.Cols.Count < 2)
			{
				return;
			}

			_codReport = (int)gridReports[e.NewRange.r1, "Код отчета"];
			SetReportSharedAndName();
			FillGridColumns(false);
		}

		private void gridReports_KeyUp(object sender, KeyEventArgs e)
		{
			// Takes the same path as the delete button, and only for a plain Delete key with no
			// modifiers.
			if (e.KeyCode == Keys.Delete && e.Modifiers == Keys.None && gridReports.Rows.Count > 1)
			{
				DeleteCurrentReport();
			}
		}

		private void gridReports_Resize(object sender, EventArgs e)
		{
			SetGridReportsColumnsSize();
		}

		private void gridColumns_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if (e.Col != 0)
			{
				return;
			}

			DrawFixedRowCell(e);
			// Setting Handled stops the grid from drawing its own content over column 0.
			e.Handled = true;
		}

		private void gridColumns_MouseEnterCell(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// Row 0 is excluded so the "№" header never turns into the drag image.
			if (e.Col == 0 && e.Row != 0)
			{
				_hoverRow = e.Row;
				DrawFixedRowCell(e.Row, e.Col);
			}
		}

		private void gridColumns_MouseLeaveCell(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			if (e.Col == 0 && e.Row != 0)
			{
				_hoverRow = -1;
				DrawFixedRowCell(e.Row, e.Col);
			}
		}

		/// <summary>
		/// After a drop, the grid's row order is the new order. Each checked row's index is saved
		/// as its Очередность, so a checked field dropped into row 2 gets 2. Unchecked rows have no
		/// link row to update.
		/// </summary>
		private void gridColumns_AfterDragRow(object sender, C1.Win.C1FlexGrid.DragRowColEventArgs e)
		{
			// Обновим очередность
			for (int i = 1; i < gridColumns.Rows.Count; i++)
			{
				if ((bool)gridColumns[i, "Выбор"])
				{
					string sql = string.Format(
						"UPDATE [Поля_в_настраиваемых_отчетах] SET [Очередность]= {0} " +
						"WHERE [Код отчета]={1} AND [Код поля]={2} ",
						i, _codReport, gridColumns[i, "Код поля"]);

					using (SqlCommand cmd = CreateSqlCommand(sql, CommandType.Text))
					{
						cmd.ExecuteNonQuery();
					}
				}
			}
			FillGridColumns(true);
		}

		private void gridColumns_BeforeDragRow(object sender, C1.Win.C1FlexGrid.DragRowColEventArgs e)
		{
			// An unchecked row is checked and linked before dragging, so that AfterDragRow's loop
			// includes it. The 999 is overwritten there by the row index.
			if (!(bool)gridColumns[e.Row, "Выбор"])
			{
				// При перетаскивании, если строка не отмечена как выбранная, выбираем строку
				gridColumns[e.Row, "Выбор"] = true;
				string sql = string.Format(
					"IF NOT EXISTS(SELECT [Код поля] FROM[Поля_в_настраиваемых_отчетах] " +
					"WHERE [Код отчета]={0} AND [Код поля]={1}) " +
					"INSERT INTO [Поля_в_настраиваемых_отчетах] ([Код отчета],[Код поля],Очередность) " +
					"VALUES({2}, {3}, 999)", _codReport, gridColumns[e.Row, "Код поля"],
					_codReport, gridColumns[e.Row, "Код поля"]);

				using (SqlCommand cmd = CreateSqlCommand(sql, CommandType.Text))
				{
					cmd.ExecuteNonQuery();
				}
			}
		}

		private void gridColumns_BeforeEdit(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// Only the Выбор checkbox can be edited; edits to any other column are cancelled.
			if (e.Col != gridColumns.Cols["Выбор"].Index)
			{
				e.Cancel = true;
			}
		}

		private void gridColumns_AfterEdit(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			string sql = "";
			// A checked box inserts the link only if it is missing, so checking twice adds no
			// duplicate. An unchecked box deletes the link.
			if ((bool)gridColumns[e.Row, "Выбор"])
			{
				sql = string.Format(
					"IF NOT EXISTS(SELECT [Код поля] FROM[Поля_в_настраиваемых_отчетах] " +
					"WHERE [Код отчета]={0} AND [Код поля]={1}) " +
					"INSERT INTO [Поля_в_настраиваемых_отчетах] ([Код отчета],[Код поля],Очередность) " +
					"VALUES({2}, {3}, 999)", _codReport, gridColumns[e.Row, "Код поля"],
					_codReport, gridColumns[e.Row, "Код поля"]);
			}
			else
			{
				sql = string.Format(
					"DELETE FROM [Поля_в_настраиваемых_отчетах] " +
					"WHERE [Код отчета]={0} AND [Код поля]={1}",
					_codReport, gridColumns[e.Row, "Код поля"]);
			}

			using (SqlCommand cmd = CreateSqlCommand(sql, CommandType.Text))
			{
				cmd.ExecuteNonQuery();
			}

			// The reload makes the grid show the order numbers as stored after the insert or
			// delete.
			FillGridColumns(true);
		}

		private void gridColumns_Resize(object sender, EventArgs e)
		{
			SetGridColumnsColumnsSize();
		}

		private void ErrorBox(string text)
		{
			// Shows the message modally, with the form as its owner.
			MessageBox.Show(this, text, "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error);
		}

		private void txtReportName_TextChanged(object sender, EventArgs e)
		{
			// Saves on every change of text, and the comparison is case-sensitive. The guard
			// covers the reload, so the reselect it causes leaves the text box alone. The reload
			// also shows the new name in the list.
			if (!_changeInternal && string.Compare(_reportName, txtReportName.Text, false) != 0)
			{
				_changeInternal = true;
				UpdateReportName(txtReportName.Text);
				FillGirdReports(true);
				_changeInternal = false;
			}
		}

		private void cbxSharedReport_CheckedChanged(object sender, EventArgs e)
		{
			// Skipped while SetReportSharedAndName is filling the checkbox, so loading a report
			// does not rewrite its flag.
			if (!_changeInternal)
			{
				UpdateReportShared(cbxSharedReport.Checked);
			}
		}
		#endregion

		#region Component Designer generated code
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// components holds the tooltip and the image list created in InitializeComponent.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(НастройкаПолейСпискаДокументовForm));
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			this.gridReports = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.label3 = new System.Windows.Forms.Label();
			this.btnCopyReport = new System.Windows.Forms.Button();
			this.gridColumns = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.btnDefaultSettings = new System.Windows.Forms.Button();
			this.label2 = new System.Windows.Forms.Label();
			this.cbxSharedReport = new System.Windows.Forms.CheckBox();
			this.txtReportName = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.btnDeleteReport = new System.Windows.Forms.Button();
			this.btnCloseForm = new System.Windows.Forms.Button();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.images = new System.Windows.Forms.ImageList(this.components);
			this.splitContainer1.Panel1.SuspendLayout();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.gridReports)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.gridColumns)).BeginInit();
			this.SuspendLayout();
			// 
			// splitContainer1
			// 
			this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.splitContainer1.Location = new System.Drawing.Point(0, 0);
			this.splitContainer1.Name = "splitContainer1";
			// 
			// splitContainer1.Panel1
			// 
			this.splitContainer1.Panel1.Controls.Add(this.gridReports);
			this.splitContainer1.Panel1.Controls.Add(this.label3);
			this.splitContainer1.Panel1.Controls.Add(this.btnCopyReport);
			// 
			// splitContainer1.Panel2
			// 
			this.splitContainer1.Panel2.Controls.Add(this.gridColumns);
			this.splitContainer1.Panel2.Controls.Add(this.btnDefaultSettings);
			this.splitContainer1.Panel2.Controls.Add(this.label2);
			this.splitContainer1.Panel2.Controls.Add(this.cbxSharedReport);
			this.splitContainer1.Panel2.Controls.Add(this.txtReportName);
			this.splitContainer1.Panel2.Controls.Add(this.label1);
			this.splitContainer1.Panel2.Controls.Add(this.btnDeleteReport);
			this.splitContainer1.Panel2.Controls.Add(this.btnCloseForm);
			this.splitContainer1.Size = new System.Drawing.Size(692, 469);
			this.splitContainer1.SplitterDistance = 352;
			this.splitContainer1.TabIndex = 0;
			// 
			// gridReports
			// 
			this.gridReports.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
			this.gridReports.AllowEditing = false;
			this.gridReports.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
			this.gridReports.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.gridReports.AutoResize = false;
			this.gridReports.BackColor = System.Drawing.Color.White;
			this.gridReports.ColumnInfo = "10,0,0,0,0,85,Columns:0{Width:170;}\t1{Width:170;}\t";
			this.gridReports.ExtendLastCol = true;
			this.gridReports.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
			this.gridReports.ForeColor = System.Drawing.Color.Black;
			this.gridReports.Location = new System.Drawing.Point(3, 12);
			this.gridReports.Name = "gridReports";
			this.gridReports.Rows.DefaultSize = 17;
			this.gridReports.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
			this.gridReports.ShowSort = false;
			this.gridReports.ShowThemedHeaders = C1.Win.C1FlexGrid.ShowThemedHeadersEnum.Rows;
			this.gridReports.Size = new System.Drawing.Size(346, 417);
			this.gridReports.StyleInfo = ((string)(resources.GetObject("gridReports.StyleInfo")));
			this.gridReports.TabIndex = 3;
			this.gridReports.UseCompatibleTextRendering = false;
			this.gridReports.AfterSelChange += new C1.Win.C1FlexGrid.RangeEventHandler(this.gridReports_AfterSelChange);
			this.gridReports.Resize += new System.EventHandler(this.gridReports_Resize);
			this.gridReports.KeyUp += new System.Windows.Forms.KeyEventHandler(this.gridReports_KeyUp);
			// 
			// label3
			// 
			this.label3.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(192, 444);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(117, 13);
			this.label3.TabIndex = 2;
			this.label3.Text = "Дублирование отчета";
			// 
			// btnCopyReport
			// 
			this.btnCopyReport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnCopyReport.Image = global::GaldaTix.Internal.Properties.Resources.По_образцу;
			this.btnCopyReport.Location = new System.Drawing.Point(315, 435);
			this.btnCopyReport.Name = "btnCopyReport";
			this.btnCopyReport.Size = new System.Drawing.Size(34, 31);
			this.btnCopyReport.TabIndex = 1;
			this.toolTip1.SetToolTip(this.btnCopyReport, "По образцу другого отчета");
			this.btnCopyReport.UseVisualStyleBackColor = true;
			this.btnCopyReport.Click += new System.EventHandler(this.btnCopyReport_Click);
			// 
			// gridColumns
			// 
			this.gridColumns.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Rows;
			this.gridColumns.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None;
			this.gridColumns.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
			this.gridColumns.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.gridColumns.AutoSearchDelay = 2D;
			this.gridColumns.BackColor = System.Drawing.Color.White;
			this.gridColumns.ColumnInfo = "10,1,0,0,0,85,Columns:0{Width:42;}\t1{Width:251;}\t2{Width:48;}\t";
			this.gridColumns.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
			this.gridColumns.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
			this.gridColumns.ForeColor = System.Drawing.Color.Black;
			this.gridColumns.Location = new System.Drawing.Point(3, 112);
			this.gridColumns.Name = "gridColumns";
			this.gridColumns.Rows.DefaultSize = 17;
			this.gridColumns.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
			this.gridColumns.ShowSort = false;
			this.gridColumns.ShowThemedHeaders = C1.Win.C1FlexGrid.ShowThemedHeadersEnum.Rows;
			this.gridColumns.Size = new System.Drawing.Size(330, 317);
			this.gridColumns.StyleInfo = ((string)(resources.GetObject("gridColumns.StyleInfo")));
			this.gridColumns.TabIndex = 7;
			this.gridColumns.UseCompatibleTextRendering = false;
			this.gridColumns.BeforeDragRow += new C1.Win.C1FlexGrid.DragRowColEventHandler(this.gridColumns_BeforeDragRow);
			this.gridColumns.AfterEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridColumns_AfterEdit);
			this.gridColumns.MouseEnterCell += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridColumns_MouseEnterCell);
			this.gridColumns.Resize += new System.EventHandler(this.gridColumns_Resize);
			this.gridColumns.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.gridColumns_OwnerDrawCell);
			this.gridColumns.AfterDragRow += new C1.Win.C1FlexGrid.DragRowColEventHandler(this.gridColumns_AfterDragRow);
			this.gridColumns.BeforeEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridColumns_BeforeEdit);
			this.gridColumns.MouseLeaveCell += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridColumns_MouseLeaveCell);
			// 
			// btnDefaultSettings
			// 
			this.btnDefaultSettings.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btnDefaultSettings.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			this.btnDefaultSettings.Image = ((System.Drawing.Image)(resources.GetObject("btnDefaultSettings.Image")));
			this.btnDefaultSettings.Location = new System.Drawing.Point(299, 75);
			this.btnDefaultSettings.Name = "btnDefaultSettings";
			this.btnDefaultSettings.Size = new System.Drawing.Size(34, 31);
			this.btnDefaultSettings.TabIndex = 6;
			this.toolTip1.SetToolTip(this.btnDefaultSettings, "Восстановить настройку полей отчета по умолчанию");
			this.btnDefaultSettings.UseVisualStyleBackColor = true;
			this.btnDefaultSettings.Click += new System.EventHandler(this.btnDefaultSettings_Click);
			// 
			// label2
			// 
			this.label2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(157, 84);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(136, 13);
			this.label2.TabIndex = 5;
			this.label2.Text = "Настройка по умолчанию";
			// 
			// cbxSharedReport
			// 
			this.cbxSharedReport.AutoSize = true;
			this.cbxSharedReport.Location = new System.Drawing.Point(6, 83);
			this.cbxSharedReport.Name = "cbxSharedReport";
			this.cbxSharedReport.Size = new System.Drawing.Size(109, 17);
			this.cbxSharedReport.TabIndex = 4;
			this.cbxSharedReport.Text = "Общедоступный";
			this.cbxSharedReport.UseVisualStyleBackColor = true;
			this.cbxSharedReport.CheckedChanged += new System.EventHandler(this.cbxSharedReport_CheckedChanged);
			// 
			// txtReportName
			// 
			this.txtReportName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.txtReportName.Location = new System.Drawing.Point(3, 49);
			this.txtReportName.Name = "txtReportName";
			this.txtReportName.Size = new System.Drawing.Size(330, 20);
			this.txtReportName.TabIndex = 3;
			this.txtReportName.TextChanged += new System.EventHandler(this.txtReportName_TextChanged);
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(3, 30);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(122, 13);
			this.label1.TabIndex = 2;
			this.label1.Text = "Наименование отчета:";
			// 
			// btnDeleteReport
			// 
			this.btnDeleteReport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btnDeleteReport.Image = global::GaldaTix.Internal.Properties.Resources.Удалить22х22;
			this.btnDeleteReport.Location = new System.Drawing.Point(259, 12);
			this.btnDeleteReport.Name = "btnDeleteReport";
			this.btnDeleteReport.Size = new System.Drawing.Size(34, 31);
			this.btnDeleteReport.TabIndex = 1;
			this.toolTip1.SetToolTip(this.btnDeleteReport, "Удаление отчета");
			this.btnDeleteReport.UseVisualStyleBackColor = true;
			this.btnDeleteReport.Click += new System.EventHandler(this.btnDeleteReport_Click);
			// 
			// btnCloseForm
			// 
			this.btnCloseForm.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btnCloseForm.Image = global::GaldaTix.Internal.Properties.Resources.Выход_22х22;
			this.btnCloseForm.Location = new System.Drawing.Point(299, 12);
			this.btnCloseForm.Name = "btnCloseForm";
			this.btnCloseForm.Size = new System.Drawing.Size(34, 31);
			this.btnCloseForm.TabIndex = 1;
			this.toolTip1.SetToolTip(this.btnCloseForm, "Закрытие формы");
			this.btnCloseForm.UseVisualStyleBackColor = true;
			this.btnCloseForm.Click += new System.EventHandler(this.btnCloseForm_Click);
			// 
			// images
			// 
			this.images.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("images.ImageStream")));
			this.images.TransparentColor = System.Drawing.Color.Transparent;
			this.images.Images.SetKeyName(0, "arr_up_down_14_2.png");
			// 
			// НастройкаПолейСпискаДокументовForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
			this.ClientSize = new System.Drawing.Size(692, 469);
			this.Controls.Add(this.splitContainer1);
			this.MinimumSize = new System.Drawing.Size(680, 380);
			this.Name = "НастройкаПолейСпискаДокументовForm";
			this.ShowInTaskbar = false;
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Настройка полей списка документов";
			this.Load += new System.EventHandler(this.НастройкаПолейСпискаДокументовForm_Load);
			this.splitContainer1.Panel1.ResumeLayout(false);
			this.splitContainer1.Panel1.PerformLayout();
			this.splitContainer1.Panel2.ResumeLayout(false);
			this.splitContainer1.Panel2.PerformLayout();
			this.splitContainer1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.gridReports)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.gridColumns)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion
	}
}
