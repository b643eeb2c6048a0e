/*
 * Loads the work-document list for the map, adds each document's weight and volume onto the
 * matching client or warehouse map item and makes those items visible. It also creates, extends,
 * sums and deletes route sheets through stored procedures, and reorders their documents by writing
 * the Очередность column of Документы directly. Temp tables keyed by MarketDB.Spid carry document
 * codes into the procedures, so they are filled before each procedure runs. The file also manages
 * agent schedule jobs and their weekdays, lays out the GPS source grid, and applies an action to
 * every client item on the map.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;

using GaldaTix;
using GaldaTix.Internal;
using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket.Market;

using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
	public partial class MainForm : Form
	{
		#region Методы

		// Приватные методы

		
		void FillWorkDocumentGrid()
		{
			// The procedure runs before the adapter Fill below, and both use the same
			// MapDocumentSpid; the dates go in as culture-formatted short date strings.
			using(var cmd = MarketDB.CreateSqlCommand("Список_документов", CommandType.StoredProcedure))
			{
				cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
				cmd.Parameters.AddWithValue("@spid", MapDocumentSpid);
				cmd.Parameters.AddWithValue("@nach_data", rangeDatesDocuments.StartDate.ToShortDateString());
				cmd.Parameters.AddWithValue("@kon_data", rangeDatesDocuments.EndDate.ToShortDateString());
				cmd.Parameters.AddWithValue("@name_type_op", String.Empty);
				cmd.Parameters.AddWithValue("@order_by", "Районы города");
				cmd.Parameters.AddWithValue("@Дополнительный_фильтр", String.Empty);
				cmd.Parameters.AddWithValue("@Ограничение_для_типов_операций", "Для списка накладных по образцу");
				cmd.ExecuteNonQuery();
			}

			rS_Список_документов_для_картыTableAdapter.Fill(marketDataSet.RS_Список_документов_для_карты, MapDocumentSpid);

			// Subtotals are built before the image loop, because that loop starts at row 2 to skip
			// the header row and the grand-total row inserted at row 1.
			SubtotalWorkDocumentGrid();

			// BeginUpdate and EndUpdate wrap all item changes, so the map redraws once after every
			// row is applied rather than once per row.
			mapView.BeginUpdate();

			foreach (MarketDataSet.RS_Список_документов_для_картыRow row in marketDataSet.RS_Список_документов_для_карты.Rows)
			{
				// Each matching row adds one to NaklCount and adds its weight and volume to the
				// item's running totals. A partner with three rows weighing 10, 20 and 5 therefore
				// gains 3 documents and 35 weight; the totals are not reset here.
				if (ValidClientOperations.Contains(row.Операция))
				{
					// A partner added after the map items were loaded has no item yet and is skipped.
					var client = GetClientItemById(row.Код_партнера);
					if (client == null) continue;
					client.TransportData.NaklCount++;
					client.TransportData.AddFreeWeight((float) row.Вес);
					client.TransportData.AddFreeCapacity((float)row.Объем);
					client.CanSelect = true;
					client.Visible = true;
					// The dictionary is keyed by partner code, so a partner with several rows
					// keeps a single entry.
					_workDocClientsVisibility[row.Код_партнера] = client;
				}
				else if (ValidWarehouseOperations.Contains(row.Операция))
				{
					var wh = GetWarehouseItemById(row.Код_партнера);
					if (wh == null) continue;
					wh.TransportData.NaklCount++;
					wh.TransportData.AddFreeWeight((float)row.Вес);
					wh.TransportData.AddFreeCapacity((float)row.Объем);
					wh.CanSelect = true;
					wh.Visible = true;
					_workDocWarehousesVisibility[row.Код_партнера] = wh;
				}
			}

			mapView.EndUpdate();

			// Row 0 is the header and row 1 is the "Всего" total row. When the grid has only its
			// header, no total row exists, and the loop does not run.
			for (int i = 2; i < grdWorkDocuments.Rows.Count; i++)
			{
				var partnerId = (int)grdWorkDocuments.Rows[i]["Код партнера"];

				bool presentInMap = false;

				if (ValidClientOperations.Contains((string)grdWorkDocuments.Rows[i]["Операция"]))
				{
					var client = GetClientItemById(partnerId);
					// The flag is true only when the item exists and its LongLat is empty. Such
					// rows get the latlongnull image in the "Пункт разгрузки" column.
					presentInMap = client != null && client.LongLat.IsEmpty;
				}
				else if (ValidWarehouseOperations.Contains((string)grdWorkDocuments.Rows[i]["Операция"]))
				{
					var wh = GetWarehouseItemById(partnerId);
					presentInMap = wh != null && wh.LongLat.IsEmpty;					
				}

				if (presentInMap)
				{
					grdWorkDocuments.SetCellImage(i,
						grdWorkDocuments.Cols.IndexOf("Пункт разгрузки"),
						Properties.Resources.latlongnull);
				}
			}

			// Runs last, after both visibility dictionaries have been filled by the loop above.
			UpdateWorkListFilterClients();
		}

		/// <summary>
		/// Rebuilds the grand-total row for weight and volume each time it is called, with redraw
		/// off meanwhile.
		/// </summary>
		void SubtotalWorkDocumentGrid()
		{
			grdWorkDocuments.Redraw = false;
			grdWorkDocuments.SubtotalPosition = SubtotalPositionEnum.AboveData;
			// Clearing first removes the previous total row, so repeated calls never stack extra
			// subtotal rows.
			grdWorkDocuments.Subtotal(AggregateEnum.Clear);

			// A count of 1 means only the header row exists, so no total row is added and nothing
			// is frozen.
			if (grdWorkDocuments.Rows.Count != 1)
			{
				// Group level 0 with SubtotalPosition.AboveData inserts one grand-total row at
				// index 1, directly under the header.
				grdWorkDocuments.Subtotal(AggregateEnum.Sum, 0, String.Empty, "Вес");
				grdWorkDocuments.Subtotal(AggregateEnum.Sum, 0, String.Empty, "Объем");

				// Freezing one row keeps the total row pinned while scrolling, and [1,1] writes
				// its caption.
				grdWorkDocuments.Rows.Frozen = 1;
				grdWorkDocuments[1, 1] = "Всего";
			}

			grdWorkDocuments.Redraw = true;
		}

		/// <summary>
		/// Returns -1 on failure, having already shown the error. Otherwise it returns the Return
		/// value, which the code uses as the new document's code. Example: codNakl {10, 11} and a
		/// Return of 500 give documents 500, 10 and 11 the transport, and reset 10 and 11 to
		/// Очередность 0.
		/// </summary>
		int MListCreate(int codTransport, int[] codNakl)
		{
			if (codNakl == null)
			{
				throw new ArgumentNullException("codNakl");
			}

			if (codNakl.Length == 0)
			{
				throw new ArgumentException("Число накладных равно нулю", "codNakl");
			}

			int ret;
			using (var temp = MarketDB.CreateTempTable(MarketDB.Spid))
			using (var cmd = MarketDB.CreateSqlCommand("Создание_Сводной_накладной", CommandType.StoredProcedure))
			{
				// The codes must be in the spid temp table before ExecuteNonQuery, since the
				// procedure receives only the spid and not the codes.
				temp.InsertDocument(codNakl);
				cmd.Parameters.AddWithValue("@spid", MarketDB.Spid);
				cmd.Parameters.AddWithValue("@Тип_операции", "Маршрутный лист");
				cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
				cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
				cmd.ExecuteNonQuery();
				ret = (int)cmd.Parameters["Return"].Value;

				if (ret == -1)
				{
					ErrorBox.Show("Ошибка при создании маршрутного листа:\n{0}", (string)cmd.Parameters["@Сообщение"].Value);
				}
			}

			// Transport and sequence reset run only after a successful create; on -1 the caller
			// just gets -1 back.
			if (ret != -1)
			{
				MListSetTransport(ret, codTransport);
				for (int i = 0; i < codNakl.Length; i++)
				{
					MListSetTransport(codNakl[i], codTransport);
				}
				NaklResetSequence(codNakl);
			}

			return ret;
		}

		bool MListDelete(int codMList)
		{
			bool ret = true;

			// Any negative Return counts as failure here. MListCreate, MListAdd and
			// MListFromDelete treat only -1 as failure.
			using (new AppWaitCursor())
			using (var cmd = MarketDB.CreateSqlCommand("Удаление_документа", CommandType.StoredProcedure))
			{
				cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
				cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
				cmd.Parameters.AddWithValue("@kod_nakl", codMList);
				cmd.ExecuteNonQuery();

				if ((int)cmd.Parameters["Return"].Value < 0)
				{
					ErrorBox.Show("Ошибка при удалении маршрутного листа:\n{0}", (string)cmd.Parameters["@Сообщение"].Value);
					ret = false;
				}
			}

			return ret;
		}

		/// <summary>
		/// Works in two phases: it first numbers the new documents after the sheet's current
		/// maximum, then links them through the procedure with reordering turned off. The sequence
		/// UPDATEs are already written when the procedure runs, and they stay as written even if it
		/// returns -1.
		/// </summary>
		bool MListAdd(int codMList, int codTransport, int[] codNakl)
		{
			bool ret = true;
			// MAX over the route sheet's documents plus one, so added documents go after every
			// existing stop; a sheet with no linked or no sequenced documents counts as 0.
			int seq = MListMaxSequenceValue(codMList) + 1;

			using (var cmd = MarketDB.CreateSqlCommand())
			{
				// One command object is reused, and only its CommandText changes per document.
				// Example: a current maximum of 4 and three documents gives them 5, 6 and 7 in
				// array order.
				for (int i = 0; i < codNakl.Length; i++)
				{
					cmd.CommandText = String.Format("UPDATE [Документы] WITH (ROWLOCK) SET [Очередность]={0} WHERE [Код документа]={1}", seq + i, codNakl[i]);
					cmd.ExecuteNonQuery();
				}
			}

			using (var temp = MarketDB.CreateTempTable(MarketDB.Spid))
			using (var cmd = MarketDB.CreateSqlCommand("Добавление_документов_к_маршрутному_листу", CommandType.StoredProcedure))
			{
				temp.InsertDocument(codNakl);

				cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
				cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
				cmd.Parameters.AddWithValue("@spid", MarketDB.Spid);
				cmd.Parameters.AddWithValue("@kod_sv_nakl", codMList);
				// Passing 1 here asks the procedure to keep the Очередность values written above.
				cmd.Parameters.AddWithValue("@Без_переупорядочивания", 1);
				cmd.ExecuteNonQuery();

				if ((int)cmd.Parameters["Return"].Value == -1)
				{
					ErrorBox.Show("Ошибка при добавления накладных к маршрутному листу:\n{0}", (string)cmd.Parameters["@Сообщение"].Value);
					ret = false;
				}
			}

			

			if (ret)
			{
				MListSetTransport(codMList, codTransport);
				for (int i = 0; i < codNakl.Length; i++)
				{
					MListSetTransport(codNakl[i], codTransport);
				}
			}
			return ret;
		}

		/// <summary>
		/// Any negative Return counts as failure. On success only the sheet itself is reassigned to
		/// the transport, not its documents.
		/// </summary>
		bool MListSumm(int codMList, int codTransport)
		{
			bool ret = true;

			using (var cmd = MarketDB.CreateSqlCommand("Суммирование_в_маршрутном_листе", CommandType.StoredProcedure))
			{
				cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
				cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
				cmd.Parameters.AddWithValue("@kod_nakl", codMList);
				cmd.Parameters.AddWithValue("@Без_переупорядочивания", 1);
				cmd.ExecuteNonQuery();

				if ((int)cmd.Parameters["Return"].Value < 0)
				{
					ErrorBox.Show("Ошибка при суммировании данных в маршрутном листе:\n{0}", (string)cmd.Parameters["@Сообщение"].Value);
					ret = false;
				}
			}

			if (ret)
			{
				MListSetTransport(codMList, codTransport);
			}

			return ret;
		}

		/// <summary>
		/// Only codNakl goes to the procedure; codMlist is used solely to reassign that sheet's
		/// transport after a successful removal.
		/// </summary>
		bool MListFromDelete(int codMlist, int codTransport, int codNakl)
		{
			bool ret = true;

			using (new AppWaitCursor())
			{
				using (var cmd = MarketDB.CreateSqlCommand("Удаление_документа_из_маршрутного_листа", CommandType.StoredProcedure))
				{
					cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
					cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
					cmd.Parameters.AddWithValue("@kod_nakl", codNakl);
					cmd.Parameters.AddWithValue("@Без_переупорядочивания", 1);
					cmd.ExecuteNonQuery();

					if ((int)cmd.Parameters["Return"].Value == -1)
					{
						ErrorBox.Show("Ошибка при удалении накладной из маршрутного листа:\n{0}", (string)cmd.Parameters["@Сообщение"].Value);
						ret = false;
					}
				}

				if (ret)
				{
					MListSetTransport(codMlist, codTransport);
				}
			}

			return ret;
		}

		/// <summary>
		/// Writes the transport and its driver together. The driver code comes from
		/// _transportTable's row for codTransport, so the transport must be present in that table.
		/// </summary>
		void MListSetTransport(int codDocument, int codTransport)
		{
			using (var cmd = MarketDB.CreateSqlCommand())
			{
				cmd.CommandText = "UPDATE Документы SET [Код транспорта]=@кодТранспорта, [Код водителя]=@кодВодителя WHERE [Код документа]=@кодДокумента";
				cmd.Parameters.AddWithValue("@кодТранспорта", codTransport);
				cmd.Parameters.AddWithValue("@кодВодителя", _transportTable.GetById(codTransport).Код_водителя);
				cmd.Parameters.AddWithValue("@кодДокумента",codDocument);
				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// GROUP BY with the HAVING filter leaves at most one group. No linked rows gives a null
		/// scalar, and all-NULL sequences give DBNull; in both cases `as int?` yields null, which
		/// becomes 0. Sequences 1, 2 and 5 return 5.
		/// </summary>
		int MListMaxSequenceValue(int idMList)
		{
			using (var cmd = MarketDB.CreateSqlCommand())
			{
				cmd.CommandText = "SELECT     MAX(Очередность) AS max FROM         Документы WITH (nolock) GROUP BY [Код связи с маршрутным листом] HAVING      ([Код связи с маршрутным листом] = @кодСвязиСМаршрутнымЛистом)";
				cmd.Parameters.AddWithValue("@кодСвязиСМаршрутнымЛистом", idMList);
				return cmd.ExecuteScalar() as int? ?? 0;
			}
		}

		int GetNaklSequence(int idNakl)
		{
			using (var cmd = MarketDB.CreateSqlCommand())
			{
				cmd.CommandText = "SELECT Очередность FROM Документы WITH(NOLOCK) WHERE [Код документа]=@кодДокумента";
				cmd.Parameters.AddWithValue("@кодДокумента", idNakl);
				// The cast needs an existing document with a non-NULL Очередность; a null or
				// DBNull scalar makes the cast throw.
				return (int)cmd.ExecuteScalar();
			}
		}

		/// <summary>
		/// Builds a literal IN list, so {10, 11, 12} becomes "IN (10,11,12)". An empty list would
		/// produce "IN ()", which the server rejects. MListCreate rejects empty input before this
		/// is reached.
		/// </summary>
		void NaklResetSequence(IList<int> idNakls)
		{
			System.Text.StringBuilder buf = new System.Text.StringBuilder("UPDATE [Документы] WITH (ROWLOCK) SET [Очередность]=0 WHERE [Код документа] IN (");
			for (int i = 0; i < idNakls.Count; i++)
			{
				buf.Append(idNakls[i]);
				if (i != idNakls.Count - 1)
				{
					buf.Append(',');
				}
			}
			buf.Append(')');
			using (var cmd = MarketDB.CreateSqlCommand())
			{
				cmd.CommandText = buf.ToString();
				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Moves the source document into the target's slot and pushes the target and everything
		/// after it down by one. Example: [A,B,C,D] numbered 1 to 4, with D dropped on B (sequence
		/// 2): B becomes 3, C 4, D 5, and then D is overwritten with 2. The result is A1, D2, B3,
		/// C4.
		/// </summary>
		void ChangeSequence(Node mlist, Node srcNaklNode, Node dstNaklNode)
		{
			int[] nakls = GetNaklsFromMlistNode(mlist);
			int dstIdNakl = (int)dstNaklNode.Row[WTCol.Id];

			int dstSeq = GetNaklSequence(dstIdNakl);

			// Ищем элемент
			int i = 0;
			// The position comes from the node's document order, not from stored values. If the
			// target is not found, i equals the length, so nothing shifts and only the source gets
			// dstSeq.
			for (; i < nakls.Length; i++)
			{
				if (nakls[i] == dstIdNakl)
					break;
			}
			// Все идущие за ним элементы увеличиваем на 1
			int seq = dstSeq + 1;
			while (i < nakls.Length)
			{
				using (var cmd = MarketDB.CreateSqlCommand(String.Format("UPDATE [Документы] WITH (ROWLOCK) SET [Очередность]={0} WHERE [Код документа]={1}", seq++, nakls[i])))
				{
					cmd.ExecuteNonQuery();
					i++;
				}
			}

			// И присваиваем перемещаемому значению старое значение конечного
			using (var cmd = MarketDB.CreateSqlCommand(String.Format("UPDATE [Документы] WITH (ROWLOCK) SET [Очередность]={0} WHERE [Код документа]={1}", dstSeq, (int)srcNaklNode.Row[WTCol.Id])))
			{
				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Opens a gap the size of idNakls at the target's sequence, then fills it with idNakls in
		/// list order. Example: [A,B,C] numbered 1 to 3, target B, inserting [X,Y]: B becomes 4 and
		/// C becomes 5, then X gets 2 and Y gets 3.
		/// </summary>
		void InsertNaklsBefore(Node mlist, Node dstNaklNode, IList<int> idNakls)
		{
			// Код направляющей накладной в перемещаемом маршрутном листе
			int[] nakls = GetNaklsFromMlistNode(mlist);
			int dstIdNakl = (int)dstNaklNode.Row[WTCol.Id];

			// Значение очередности направляющей накладной, в перемещаемом маршрутном листе.
			int dstSeq = GetNaklSequence(dstIdNakl);

			// Ищем направляющий элемент
			int i = 0;
			for (; i < nakls.Length; i++)
			{
				if (nakls[i] == dstIdNakl)
					break;
			}
			// The shift starts at dstSeq plus the insert count, leaving dstSeq through
			// dstSeq+count-1 free for the inserted documents.
			int seq = dstSeq + idNakls.Count;
			using (var cmd = MarketDB.CreateSqlCommand())
			{
				for (; i < nakls.Length; i++)
				{
					cmd.CommandText = String.Format("UPDATE [Документы] WITH (ROWLOCK) SET [Очередность]={0} WHERE [Код документа]={1}", seq++, nakls[i]);
					cmd.ExecuteNonQuery();
				}

				for (i = 0; i < idNakls.Count; i++)
				{
					cmd.CommandText = String.Format("UPDATE [Документы] WITH (ROWLOCK) SET [Очередность]={0} WHERE [Код документа]={1}", dstSeq + i, idNakls[i]);
					cmd.ExecuteNonQuery();
				}
			}
		}

		List<AgentScheduleJob> ScheduleJobLoad(int кодПользователя)
		{
			return ScheduleJobLoad(кодПользователя, 0);
		}

		/// <summary>
		/// Jobs whose partner has no client item on the map are dropped. On any exception, the
		/// error is shown and the jobs read before the failure are still returned.
		/// </summary>
		List<AgentScheduleJob> ScheduleJobLoad(int кодПользователя, int кодЗадания)
		{
			var ret = new List<AgentScheduleJob>();
			try
			{
				using (var cmd = MarketDB.CreateSqlCommand("map_CRM_СписокЗаданийПользователя", CommandType.StoredProcedure))
				{
					cmd.Parameters.AddWithValue("@кодПользователя", кодПользователя);
					cmd.Parameters.AddWithValue("@кодЗадания", кодЗадания);

					using (var rd = cmd.ExecuteReader())
					{
						while (rd.Read())
						{
							var scheduleJob = new AgentScheduleJob(rd);

							if (GetClientItemById(scheduleJob.КодПартнера) != null)
							{
								ret.Add(scheduleJob);
							}
						}
					}
				}
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, "Ошибка загрузки заданий пользователя.");
			}
			return ret;
		}

		/// <summary>
		/// Returns null on a -1 Return, on an exception, or unless reloading by the new job code
		/// yields exactly one job. A job for a partner missing from the map is created on the
		/// server but filtered out on reload, so this method returns null for it.
		/// </summary>
		AgentScheduleJob ScheduleJobCreate(int кодПользователя, string weekDayName, int кодПартнера)
		{
			int retCode = 0;

			try
			{
				using (var cmd = MarketDB.CreateSqlCommand("map_CRM_СоздатьЗаданиеПользователя", CommandType.StoredProcedure))
				{
					cmd.Parameters.AddWithValue("@кодПользователя", кодПользователя);
					cmd.Parameters.AddWithValue("@кодПартнера", кодПартнера);
					cmd.Parameters.AddWithValue("@деньНедели", weekDayName);
					cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
					cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
					cmd.ExecuteNonQuery();
					// On success, Return carries the new job's code, which is passed straight to
					// ScheduleJobLoad below.
					retCode = (int)cmd.Parameters["Return"].Value;
					if (retCode == -1)
					{
						ErrorBox.Show("Ошибка создания задания: {0}", cmd.Parameters["@Сообщение"].Value);
						return null;
					}
				}
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, "Ошибка создания задания.");
				return null;
			}

			List<AgentScheduleJob> scheduleJob = ScheduleJobLoad(кодПользователя, retCode);
			if (scheduleJob.Count != 1)
			{
				return null;
			}

			return scheduleJob[0];
		}

		/// <summary>
		/// Only a Return of -1 counts as failure; every other code, and finishing without an
		/// exception, returns true.
		/// </summary>
		bool ScheduleJobDelete(int кодЗадания)
		{
			try
			{
				using (var cmd = MarketDB.CreateSqlCommand("CRM_Задания_Удаление_задания", CommandType.StoredProcedure))
				{
					cmd.Parameters.AddWithValue("@Код_задания", кодЗадания);
					cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
					cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
					cmd.ExecuteNonQuery();
					int retCode = (int)cmd.Parameters["Return"].Value;
					if (retCode == -1)
					{
						ErrorBox.Show("Ошибка удаления задания: {0}", cmd.Parameters["@Сообщение"].Value);
						return false;
					}
				}
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, "Ошибка удаления задания.");
				return false;
			}

			return true;
		}

		bool ScheduleJobAddWeekDay(int кодЗадания, int кодРасписания, string деньНедели)
		{
			// The message is built once and reused for both the procedure error and an exception,
			// so both name the weekday.
			string errMessage = String.Format("Ошибка добавления дня недели {0}.", деньНедели);

			try
			{
				using (var cmd = MarketDB.CreateSqlCommand("map_CRM_ДобавитьДеньНеделиВРасписанииЗадания", CommandType.StoredProcedure))
				{
					cmd.Parameters.AddWithValue("@кодЗадания", кодЗадания);
					cmd.Parameters.AddWithValue("@кодРасписания", кодРасписания);
					cmd.Parameters.AddWithValue("@деньНедели", деньНедели);
					cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
					cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;

					cmd.ExecuteNonQuery();

					int retCode = (int)cmd.Parameters["Return"].Value;

					if (retCode == -1)
					{
						ErrorBox.Show("{0}: {1}", errMessage, cmd.Parameters["@Сообщение"].Value);
						return false;
					}
				}
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, errMessage);
				return false;
			}			

			return true;
		}

		/// <summary>
		/// Same pattern as ScheduleJobAddWeekDay: -1 or an exception shows errMessage and returns
		/// false.
		/// </summary>
		bool ScheduleJobDeleteWeekDay(int кодЗадания, int кодРасписания, string деньНедели)
		{
			string errMessage = String.Format("Ошибка удаления дня недели {0}.", деньНедели);

			try
			{
				using (var cmd = MarketDB.CreateSqlCommand("map_CRM_УдалитьДеньНеделиИзРасписанияЗадания", CommandType.StoredProcedure))
				{
					cmd.Parameters.AddWithValue("@кодЗадания", кодЗадания);
					cmd.Parameters.AddWithValue("@кодРасписания", кодРасписания);
					cmd.Parameters.AddWithValue("@деньНедели", деньНедели);
					cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
					cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;

					cmd.ExecuteNonQuery();

					int retCode = (int)cmd.Parameters["Return"].Value;

					if (retCode == -1)
					{
						ErrorBox.Show("{0}: {1}", errMessage, cmd.Parameters["@Сообщение"].Value);
						return false;
					}
				}
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, errMessage);
				return false;
			}
			return true;
		}

		/// <summary>
		/// The visit time is sent as a full DateTime value; -1 or an exception shows errMessage and
		/// returns false.
		/// </summary>
		bool ScheduleJobSetWeekDayTime(int кодЗадания, int кодРасписания, string деньНедели, DateTime время)
		{
			string errMessage = String.Format("Ошибка установки времени посещения для {0}", деньНедели);

			try
			{
				using (var cmd = MarketDB.CreateSqlCommand("map_CRM_УстановитьВремяДняНеделиВРасписанииЗадания", CommandType.StoredProcedure))
				{
					cmd.Parameters.AddWithValue("@кодЗадания", кодЗадания);
					cmd.Parameters.AddWithValue("@кодРасписания", кодРасписания);
					cmd.Parameters.AddWithValue("@деньНедели", деньНедели);
					cmd.Parameters.AddWithValue("@время", время);
					cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
					cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;

					cmd.ExecuteNonQuery();

					int retCode = (int)cmd.Parameters["Return"].Value;

					if (retCode == -1)
					{
						ErrorBox.Show("{0}: {1}", errMessage, cmd.Parameters["@Сообщение"].Value);
						return false;
					}
				}
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, errMessage);
				return false;
			}
			return true;
		}
		/// <summary>
		/// Columns are found by name, so the bound table must contain every column named here. Each
		/// Move shifts the columns around it, so the final layout depends on the order of these
		/// calls; "Время" is moved to 4 last.
		/// </summary>
		private void SetupGridGpsDataSource()
		{
			// DataMember is cleared before DataSource is set, so the grid binds to the table
			// itself rather than to a member of it.
			gridGpsDataSources.DataMember = null;
			gridGpsDataSources.DataSource = _gpsSourceTable;
			gridGpsDataSources.Rows.DefaultSize = 20;
			// With no fixed columns, "Тип источника" at index 0 is an ordinary data column.
			gridGpsDataSources.Cols.Fixed = 0;

			gridGpsDataSources.Cols["Тип источника"].Move(0);
			gridGpsDataSources.Cols["Тип источника"].Caption = String.Empty;
			gridGpsDataSources.Cols["Тип источника"].Width = 30;

			gridGpsDataSources.Cols["Активный"].Move(1);
			gridGpsDataSources.Cols["Активный"].Caption = String.Empty;
			gridGpsDataSources.Cols["Активный"].Width = 30;

			gridGpsDataSources.Cols["Источник"].Move(2);

			gridGpsDataSources.Cols["Цвет"].Visible = false;
			gridGpsDataSources.Cols["Код"].Visible = false;

			gridGpsDataSources.Cols["Начальное время"].Move(3);
			gridGpsDataSources.Cols["Начальное время"].Width = 100;
			// Start time, end time, track length, average speed and maximum speed show only for
			// track data; "Время" below shows only for any other data type.
			gridGpsDataSources.Cols["Начальное время"].Visible = (_gpsSourceTable.DataType == GpsSourceDataType.Tracks);

			gridGpsDataSources.Cols["Конечное время"].Move(4);
			gridGpsDataSources.Cols["Конечное время"].Width = 100;
			gridGpsDataSources.Cols["Конечное время"].Visible = (_gpsSourceTable.DataType == GpsSourceDataType.Tracks);

			gridGpsDataSources.Cols["Длина трека"].Move(5);
			gridGpsDataSources.Cols["Длина трека"].Width = 80;
			gridGpsDataSources.Cols["Длина трека"].Visible = (_gpsSourceTable.DataType == GpsSourceDataType.Tracks);

			gridGpsDataSources.Cols["Средняя скорость"].Move(6);
			gridGpsDataSources.Cols["Средняя скорость"].Width = 80;
			gridGpsDataSources.Cols["Средняя скорость"].Visible = (_gpsSourceTable.DataType == GpsSourceDataType.Tracks);

			gridGpsDataSources.Cols["Максимальная скорость"].Move(8);
			gridGpsDataSources.Cols["Максимальная скорость"].Width = 80;
			gridGpsDataSources.Cols["Максимальная скорость"].Visible = (_gpsSourceTable.DataType == GpsSourceDataType.Tracks);

			gridGpsDataSources.Cols["Время"].Move(4);
			gridGpsDataSources.Cols["Время"].Width = 80;
			gridGpsDataSources.Cols["Время"].Visible = !(_gpsSourceTable.DataType == GpsSourceDataType.Tracks);
		}
		/// <summary>
		/// Invokes the action on every item whose Filter is ClientItem, casting it to
		/// MapViewClientItem. All changes sit inside one BeginUpdate/EndUpdate pair, so the map
		/// redraws once after the loop.
		/// </summary>
		private void SetMapViewClientsProps(Action<MapViewClientItem> action)
		{
			if (action == null)
			{
				throw new ArgumentNullException("action");
			}

			mapView.BeginUpdate();
			mapView.Items.ForEach((item) =>
			{
				if (item.Filter == MapViewItemFilter.ClientItem)
				{
					action.Invoke((MapViewClientItem)item);
				}
			});
			mapView.EndUpdate();
		}
		#endregion Методы
	}
}
