/*
 * Loads the transport list from one database query into Transport objects held by this table, and
 * writes two kinds of later user edits straight back to the database. Fill turns each result row
 * into a Transport and adds it. OnListChanged reacts to item edits, picks an update statement by
 * the changed property's display name and runs it with the transport's code and the new value.
 * Database errors on either path are shown to the user and not rethrown.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Market
{
    public class TransportTable : Table<Transport>
    {
        public TransportTable(MarketDB marketDb, string name)
            : base(marketDb, name)
        {
        }

        protected override void Fill()
        {
            try
            {
                DataTable transports = MarketDB.Fill(MarketSqlString.TransportQuery);

                // An exception on any row ends the loop, and the rows added before it stay in the
                // table.
                foreach (DataRow row in transports.Rows)
                {
                    // Code columns are cast directly, so a NULL there throws InvalidCastException;
                    // the text columns go through SafeCastString instead.
                    var transport = new Transport((int)row["Код транспорта"]);
                    transport.BeginInit();
                    transport.Код_партнера = (int)row["Код партнера"];
                    transport.Наименование_марки_автомобиля = Utils.SafeCastString(row["Наименование марки автомобиля"]);
                    transport.Номер_транспорта = Utils.SafeCastString(row["Номер транспорта"]);
                    transport.Прицеп = Utils.SafeCastString(row["Прицеп"]);
                    transport.Номер_прицепа = Utils.SafeCastString(row["Номер прицепа"]);
                    transport.Наименование_модели_автомобиля = Utils.SafeCastString(row["Наименование модели автомобиля"]);
                    transport.Наименование_модификации_автомобиля = Utils.SafeCastString(row["Наименование модификации автомобиля"]);
                    transport.Цвет_автомобиля = Utils.SafeCastString(row["Цвет автомобиля"]);
                    transport.VIN = Utils.SafeCastString(row["VIN"]);
                    transport.Вес = Convert.ToDouble(row["Вес"]);
                    transport.Объем = Convert.ToDouble(row["Объем"]);
                    transport.Код_водителя = (int)row["Код водителя"];
                    transport.Цветовой_код = Utils.SafeCastColor(row["Цветовой код"]);
                    transport.AT = (bool)row["AT"];
                    transport.EndInit();

                    // The object is added only after EndInit, so the assignments above happen
                    // before it is in the list and cannot raise a list change on this table.
                    Add(transport);
                }
            }
            catch (Exception ex)
            {
                ErrorBox.Show(ex, "Не могу получить таблицу \"Транспорт\"");
            }
        }

        protected override void OnListChanged(ListChangedEventArgs e)
        {
            // As in AgentTable: an edited colour or AT flag is written to the database at once.
            base.OnListChanged(e);

            if (e.ListChangedType != ListChangedType.ItemChanged)
                return;

            // NewIndex is the position of the edited item; the display name alone decides which
            // statement runs, so a different display name on either property stops its writes.
            Transport item = this[e.NewIndex];
            string sql;
            int value;
            if (e.PropertyDescriptor.DisplayName == "Цветовой код")
            {
                sql = MarketSqlString.TransportUpdateColor;
                // ToArgb packs alpha, red, green and blue into one int, so Color.Red is stored as
                // -65536.
                value = item.Цветовой_код.ToArgb();
            }
            else if (e.PropertyDescriptor.DisplayName == "AT")
            {
                sql = MarketSqlString.TransportUpdateAT;
                value = item.AT ? 1 : 0;
            }
            else
                return;

            try
            {
                using (SqlCommand upd = MarketDB.CreateSqlCommand(sql))
                {
                    upd.Parameters.AddWithValue("@Код", item.Код_транспорта);
                    upd.Parameters.AddWithValue("@Значение", value);
                    // If this fails, the in-memory item keeps its new value.
                    upd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                ErrorBox.Show(ex, "Не могу изменить транспорт {0}", item.Номер_транспорта);
            }
        }
    }
}
