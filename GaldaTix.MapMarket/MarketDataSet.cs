/*
 * Describes five result tables of map-list stored procedures as a typed DataSet and fills them.
 * Each table class passes its name and its column name, type pairs to a shared generic base, which
 * builds the columns and creates rows of the table's row type by reflection; typed rows read
 * values by column name with a cast. Each adapter needs Connection set, runs one stored procedure
 * with its arguments, clears the target table first unless ClearBeforeFill is false, and returns
 * the row count from SqlDataAdapter.Fill.
 */
namespace GaldaTix.MapMarket
{
	using System;
	using System.Data;
	using System.Reflection;

	/// <summary>
	/// Typed data set of the map lists: the tables, columns and typed rows the program reads.
	/// Columns a procedure returns beyond these are added by Fill.
	/// </summary>
	public partial class MarketDataSet : DataSet
	{
		public MarketDataSet()
		{
			// The names registered here must match the strings the accessors below look up;
			// Tables[name] returns null for an unknown name, so a mismatch shows up as a null
			// table rather than an error.
			DataSetName = "MarketDataSet";
			Tables.Add(new RS_Список_партнеров_для_картыDataTable());
			Tables.Add(new RS_Список_складов_для_картыDataTable());
			Tables.Add(new RS_Список_документов_для_картыDataTable());
			Tables.Add(new Список_маршрутных_листовDataTable());
			Tables.Add(new Список_накладныхDataTable());
		}

		public RS_Список_партнеров_для_картыDataTable RS_Список_партнеров_для_карты { get { return (RS_Список_партнеров_для_картыDataTable)Tables["RS_Список_партнеров_для_карты"]; } }
		public RS_Список_складов_для_картыDataTable RS_Список_складов_для_карты { get { return (RS_Список_складов_для_картыDataTable)Tables["RS_Список_складов_для_карты"]; } }
		public RS_Список_документов_для_картыDataTable RS_Список_документов_для_карты { get { return (RS_Список_документов_для_картыDataTable)Tables["RS_Список_документов_для_карты"]; } }
		public Список_маршрутных_листовDataTable Список_маршрутных_листов { get { return (Список_маршрутных_листовDataTable)Tables["Список_маршрутных_листов"]; } }
		public Список_накладныхDataTable Список_накладных { get { return (Список_накладныхDataTable)Tables["Список_накладных"]; } }

		/// <summary> A table of typed rows; columns are given as name, type pairs. </summary>
		public abstract class MarketDataTable<TRow> : DataTable where TRow : DataRow
		{
			/// <summary>
			/// The pairs are read two at a time: ("Вес", typeof(double)) adds one double column. An
			/// odd count throws IndexOutOfRangeException on the last name, and a swapped pair
			/// throws InvalidCastException.
			/// </summary>
			protected MarketDataTable(string name, params object[] columns)
			{
				TableName = name;
				for (int i = 0; i < columns.Length; i += 2)
					Columns.Add((string)columns[i], (Type)columns[i + 1]);
			}

			/// <summary>
			/// Casts the stored row to TRow; an index outside Rows throws.
			/// </summary>
			public TRow this[int index] { get { return (TRow)Rows[index]; } }

			/// <summary>
			/// Tells DataTable which row class it creates, so rows made by NewRow or by a data
			/// adapter are TRow.
			/// </summary>
			protected override Type GetRowType() { return typeof(TRow); }

			protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
			{
				// NonPublic is included because the typed row constructors are internal and
				// DataRow's own builder constructor is not public either; the single argument
				// selects the constructor taking a DataRowBuilder.
				return (DataRow)Activator.CreateInstance(typeof(TRow), BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null, new object[] { builder }, null);
			}
		}

		/// <summary>
		/// Uses plain DataRow, so partner values are read by column name; its coordinate columns
		/// are Long and Lat.
		/// </summary>
		public class RS_Список_партнеров_для_картыDataTable : MarketDataTable<DataRow>
		{
			public RS_Список_партнеров_для_картыDataTable()
				: base("RS_Список_партнеров_для_карты", "Код партнера", typeof(int), "Наименование партнера", typeof(string), "Адрес", typeof(string),
					"Long", typeof(decimal), "Lat", typeof(decimal)) { }
		}

		public class RS_Список_складов_для_картыDataTable : MarketDataTable<DataRow>
		{
			/// <summary>
			/// The warehouse coordinates are named Longitude and Latitude, unlike Long and Lat in
			/// the partner table.
			/// </summary>
			public RS_Список_складов_для_картыDataTable()
				: base("RS_Список_складов_для_карты", "Код склада", typeof(int), "Наименование склада", typeof(string),
					"Longitude", typeof(decimal), "Latitude", typeof(decimal)) { }
		}

		public class RS_Список_документов_для_картыDataTable : MarketDataTable<RS_Список_документов_для_картыRow>
		{
			public RS_Список_документов_для_картыDataTable()
				: base("RS_Список_документов_для_карты", "Код документа", typeof(int), "№ док", typeof(string), "Операция", typeof(string),
					"Код партнера", typeof(int), "Пункт разгрузки", typeof(string), "Вес", typeof(double), "Объем", typeof(double), "Главный склад", typeof(int)) { }
		}

		/// <summary>
		/// Exposes five of the table's eight columns; the others, such as "№ док", are read by
		/// column name.
		/// </summary>
		public class RS_Список_документов_для_картыRow : DataRow
		{
			internal RS_Список_документов_для_картыRow(DataRowBuilder builder) : base(builder) { }
			/// <summary>
			/// Each getter casts the stored value, so a NULL field throws InvalidCastException.
			/// </summary>
			public int Код_документа { get { return (int)this["Код документа"]; } }
			public int Код_партнера { get { return (int)this["Код партнера"]; } }
			public string Операция { get { return (string)this["Операция"]; } }
			public double Вес { get { return (double)this["Вес"]; } }
			public double Объем { get { return (double)this["Объем"]; } }
		}

		public class Список_маршрутных_листовDataTable : MarketDataTable<Список_маршрутных_листовRow>
		{
			public Список_маршрутных_листовDataTable()
				: base("Список_маршрутных_листов", "Код документа", typeof(int), "Номер документа", typeof(string), "Вес", typeof(double), "Объем", typeof(double),
					"Дата", typeof(DateTime), "Кол-во упаковок", typeof(int), "Главный склад", typeof(int)) { }
		}

		public class Список_маршрутных_листовRow : DataRow
		{
			internal Список_маршрутных_листовRow(DataRowBuilder builder) : base(builder) { }
			public int Код_документа { get { return (int)this["Код документа"]; } }
			public string Номер_документа { get { return (string)this["Номер документа"]; } }
			public double Вес { get { return (double)this["Вес"]; } }
			public double Объем { get { return (double)this["Объем"]; } }
			public DateTime Дата { get { return (DateTime)this["Дата"]; } }
			/// <summary>
			/// Reads the "Кол-во упаковок" column, whose hyphens cannot appear in a C# identifier.
			/// </summary>
			public int _Кол_во_упаковок { get { return (int)this["Кол-во упаковок"]; } }
			public int Главный_склад { get { return (int)this["Главный склад"]; } }
		}

		public class Список_накладныхDataTable : MarketDataTable<Список_накладныхRow>
		{
			public Список_накладныхDataTable()
				: base("Список_накладных", "Код документа", typeof(int), "Номер документа", typeof(string), "Вес", typeof(double), "Объем", typeof(double),
					"Пункт разгрузки", typeof(string), "Latitude", typeof(decimal), "Longitude", typeof(decimal), "Наименование партнера", typeof(string),
					"Код партнера", typeof(int), "Дата", typeof(DateTime), "Кол-во упаковок", typeof(int), "Название типа операции", typeof(string),
					"Главный склад", typeof(int), "Очередность", typeof(int)) { }
		}

		public class Список_накладныхRow : DataRow
		{
			internal Список_накладныхRow(DataRowBuilder builder) : base(builder) { }
			public int Код_документа { get { return (int)this["Код документа"]; } }
			public string Номер_документа { get { return (string)this["Номер документа"]; } }
			public double Вес { get { return (double)this["Вес"]; } }
			public double Объем { get { return (double)this["Объем"]; } }
			public string Пункт_разгрузки { get { return (string)this["Пункт разгрузки"]; } }
			/// <summary>
			/// In this row only Пункт разгрузки and Код партнера have null checks; call them before
			/// the matching getter, which throws on NULL.
			/// </summary>
			public bool IsПункт_разгрузкиNull() { return IsNull("Пункт разгрузки"); }
			public decimal Latitude { get { return (decimal)this["Latitude"]; } }
			public decimal Longitude { get { return (decimal)this["Longitude"]; } }
			public string Наименование_партнера { get { return (string)this["Наименование партнера"]; } }
			public int Код_партнера { get { return (int)this["Код партнера"]; } }
			public bool IsКод_партнераNull() { return IsNull("Код партнера"); }
			public DateTime Дата { get { return (DateTime)this["Дата"]; } }
			public int _Кол_во_упаковок { get { return (int)this["Кол-во упаковок"]; } }
			public string Название_типа_операции { get { return (string)this["Название типа операции"]; } }
			public int Главный_склад { get { return (int)this["Главный склад"]; } }
			public int Очередность { get { return (int)this["Очередность"]; } }
		}
	}
}

namespace GaldaTix.MapMarket.MarketDataSetTableAdapters
{
	using System.ComponentModel;
	using System.Data;
	using System.Data.SqlClient;

	/// <summary>
	/// Fills a table from a stored procedure of the Market database on Connection.
	/// </summary>
	public abstract class MarketTableAdapter : Component
	{
		/// <summary>
		/// True by default, so each Fill replaces the table's rows.
		/// </summary>
		private bool clearBeforeFill = true;

		public SqlConnection Connection { get; set; }

		public bool ClearBeforeFill
		{
			get { return clearBeforeFill; }
			set { clearBeforeFill = value; }
		}

		/// <param name="parameters">Parameter name, value pairs; a null value is sent as NULL.</param>
		protected int FillByProcedure(DataTable dataTable, string procedure, params object[] parameters)
		{
			// Connection must be assigned before Fill. SqlDataAdapter.Fill opens a closed
			// connection and closes it again afterwards, and leaves an already open one open;
			// command and adapter are disposed after each call.
			using (SqlCommand command = new SqlCommand(procedure, Connection))
			using (SqlDataAdapter adapter = new SqlDataAdapter(command))
			{
				command.CommandType = CommandType.StoredProcedure;
				for (int i = 0; i < parameters.Length; i += 2)
					command.Parameters.AddWithValue((string)parameters[i], parameters[i + 1] ?? System.DBNull.Value);
				if (ClearBeforeFill)
					dataTable.Clear();
				// Returns the number of rows added.
				return adapter.Fill(dataTable);
			}
		}
	}

	public class RS_Список_партнеров_для_картыTableAdapter : MarketTableAdapter
	{
		public int Fill(MarketDataSet.RS_Список_партнеров_для_картыDataTable dataTable, int? spid)
		{
			// The parameter name string must match the procedure's own parameter name.
			return FillByProcedure(dataTable, "RS_Список_партнеров_для_карты", "@spid", spid);
		}
	}

	public class RS_Список_складов_для_картыTableAdapter : MarketTableAdapter
	{
		public int Fill(MarketDataSet.RS_Список_складов_для_картыDataTable dataTable, int? spid)
		{
			return FillByProcedure(dataTable, "RS_Список_складов_для_карты", "@spid", spid);
		}
	}

	public class RS_Список_документов_для_картыTableAdapter : MarketTableAdapter
	{
		public int Fill(MarketDataSet.RS_Список_документов_для_картыDataTable dataTable, int? spid)
		{
			return FillByProcedure(dataTable, "RS_Список_документов_для_карты", "@spid", spid);
		}
	}

	public class Список_маршрутных_листовTableAdapter : MarketTableAdapter
	{
		public int Fill(MarketDataSet.Список_маршрутных_листовDataTable dataTable, int? кодТранспорта, System.DateTime? начало, System.DateTime? конец)
		{
			// With CommandType.StoredProcedure the parameters are bound by name, so a null начало
			// or конец is sent as NULL and its meaning is left to the procedure.
			return FillByProcedure(dataTable, "Список_маршрутных_листов", "@Код_транспорта", кодТранспорта, "@Начальная_дата", начало, "@Конечная_дата", конец);
		}
	}

	public class Список_накладныхTableAdapter : MarketTableAdapter
	{
		public int Fill(MarketDataSet.Список_накладныхDataTable dataTable, int? кодМаршрутногоЛиста)
		{
			return FillByProcedure(dataTable, "Список_накладных", "@Код_маршрутного_листа", кодМаршрутногоЛиста);
		}
	}
}
