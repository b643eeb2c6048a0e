/*
 * A partner row whose descriptive fields are set only from inside the assembly and carry display
 * names and read-only marks for bound views, while the coordinates raise change notifications. The
 * partner code is the base item's Id, so it cannot be set apart from it.
 */
namespace GaldaTix.MapMarket.Market {
    using System.ComponentModel;
    using GaldaTix.Controls.MapView;

    public class Client : TableItem {
        private decimal latitude;
        private decimal longitude;

        internal Client(int id) : base(id) {}

        [ReadOnly(true), DisplayName("Наименование партнера")]
        public string Наименование_партнера { get; internal set; }

        [ReadOnly(true), DisplayName("Адрес")]
        public string Адрес { get; internal set; }

        [ReadOnly(true), DisplayName("Внешний склад")]
        public bool Внешний_склад { get; internal set; }

        [ReadOnly(true), DisplayName("Адрес офиса")]
        public string Адрес_офиса { get; internal set; }

        [DisplayName("Пункт разгрузки")]
        public string Пункт_разгрузки { get; internal set; }

        [DisplayName("Транспорт партнера")]
        public int Транспорт_партнера { get; internal set; }

        [DisplayName("Код партнера"), ReadOnly(true)]
        public int Код_партнера {
            get { return Id; }
        }

        public decimal Latitude {
            get { return latitude; }
            set {
                // Setting the current value returns early, so listeners see a Latitude change only
                // when the value really differs.
                if(value == latitude) return;

                latitude = value;
                
                NotifyPropertyChanged("Latitude");
            }
        }

        public decimal Longitude {
            get { return longitude; }
            set {
                // As with Latitude, an equal value raises no notification.
                if(value == longitude) return;

                longitude = value;
                
                NotifyPropertyChanged("Longitude");
            }
        }
    }
}
