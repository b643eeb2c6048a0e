/*
 * Loads the partner list for one spid from a stored procedure into Client objects.
 * ClientTable.Fill turns each result row into a Client and adds it to the table. A
 * TypeDescriptionProvider and CustomTypeDescriptor pair builds on TableItem's default provider. It
 * reports every property except Id, each one wrapped in a TableItemPropertyDescriptor.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Market
{
    internal class TableItemTypeDescriptor : CustomTypeDescriptor
    {
        public TableItemTypeDescriptor(ICustomTypeDescriptor parent) : base(parent)
        {
        }

        public override PropertyDescriptorCollection GetProperties()
        {
            return GetProperties(null);
        }

        /// <summary>
        /// Matches by exact name, so only a property named Id is dropped, and the rest keep their
        /// original order.
        /// </summary>
        public override PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            PropertyDescriptorCollection original = base.GetProperties(attributes);

            System.Collections.Generic.List<PropertyDescriptor> result = new System.Collections.Generic.List<PropertyDescriptor>();

            for (int i = 0; i < original.Count; i++)
            {
                if(original[i].Name!="Id")
                    result.Add(new TableItemPropertyDescriptor(original[i]));
            }

            return new PropertyDescriptorCollection(result.ToArray());
        }
    }

    internal class TableItemTypeDescriptionProvider : TypeDescriptionProvider
    {
        /// <summary>
        /// Uses the provider currently registered for TableItem as the parent, so
        /// base.GetTypeDescriptor returns that provider's descriptor for this filter to wrap.
        /// </summary>
        public TableItemTypeDescriptionProvider() : this(TypeDescriptor.GetProvider(typeof(TableItem)))
        {
        }

        public TableItemTypeDescriptionProvider(TypeDescriptionProvider parent) : base(parent)
        {
        }

        public override ICustomTypeDescriptor GetTypeDescriptor(Type objectType, object instance)
        {
            return new TableItemTypeDescriptor(base.GetTypeDescriptor(objectType, instance));
        }

    }

    public class ClientTable : Table<Client>
    {
        public readonly int spid;
        public ClientTable(MarketDB marketDb, int spid) : base(marketDb, "Список партнеров", false)
        {
            // spid is assigned before Refresh, so any Fill that Refresh triggers passes the right
            // value to the stored procedure.
            this.spid = spid;
            this.Refresh();
        }

        protected override void Fill()
        {
            DataTable dataTable;
            using (SqlCommand command = this.MarketDB.CreateSqlCommand("RS_Список_партнеров_для_карты", CommandType.StoredProcedure))
            {
                command.Parameters.AddWithValue("@spid", this.spid);
                dataTable = this.MarketDB.Fill(command);
            }
            // A null or empty result adds nothing and leaves the table as it is.
            if (dataTable == null || dataTable.Rows.Count == 0)
                return;

            for (int index = 0; index < dataTable.Rows.Count; ++index)
            {
                // Код партнера and Внешний склад are unboxed directly, so a DBNull or differently
                // typed value throws InvalidCastException. The other columns go through the
                // Utils.SafeCast helpers.
                Client client = new Client((int)dataTable.Rows[index]["Код партнера"]);
                // The property assignments sit between BeginInit and EndInit, and the client is
                // added to the table only after EndInit.
                client.BeginInit();
                client.Наименование_партнера = Utils.SafeCastString(dataTable.Rows[index]["Наименование партнера"]);
                client.Адрес = Utils.SafeCastString(dataTable.Rows[index]["Адрес"]);
                client.Внешний_склад = (bool)dataTable.Rows[index]["Внешний склад"];
                client.Адрес_офиса = Utils.SafeCastString(dataTable.Rows[index]["Адрес офиса"]);
                client.Пункт_разгрузки = Utils.SafeCastString(dataTable.Rows[index]["Пункт разгрузки"]);
                client.Транспорт_партнера = Utils.SafeCastInt(dataTable.Rows[index]["Транспорт партнера"]);
                client.Latitude = Utils.SafeCastDecimal(dataTable.Rows[index]["Lat"]);
                client.Longitude = Utils.SafeCastDecimal(dataTable.Rows[index]["Long"]);
                client.EndInit();
                this.Add(client);
            }
        }
    }
}
