using System.ComponentModel;
using System.Drawing;

namespace GaldaTix.MapMarket.Market
{
    public class Transport : TableItem
    {
        [DisplayName ("Код транспорта")]
        [ReadOnly (true)]
        public int Код_транспорта { get { return Id; } }
        [DisplayName ("Код партнера")]
        [ReadOnly (true)]
        public int Код_партнера { get; internal set; }
        [DisplayName ("Наименование марки автомобиля")]
        [ReadOnly (true)]
        public string Наименование_марки_автомобиля { get; internal set; }
        [DisplayName ("Номер транспорта")]
        [ReadOnly (true)]
        public string Номер_транспорта { get; internal set; }
        /// <summary>
        /// Without a DisplayName attribute, a property editor shows the raw property name here.
        /// </summary>
        [ReadOnly (true)]
        public string Прицеп { get; internal set; }
        [DisplayName ("Номер прицепа")]
        [ReadOnly (true)]
        public string Номер_прицепа { get; internal set; }
        [DisplayName ("Наименование модели автомобиля")]
        [ReadOnly (true)]
        public string Наименование_модели_автомобиля { get; internal set; }
        [DisplayName ("Наименование модификации автомобиля")]
        [ReadOnly (true)]
        public string Наименование_модификации_автомобиля { get; internal set; }
        [DisplayName ("Цвет автомобиля")]
        [ReadOnly (true)]
        public string Цвет_автомобиля { get; internal set; }
        [DisplayName ("Цветовой код")]
        public Color Цветовой_код {
            get { return цветовой_код;}
            set {
                if (value == цветовой_код) return;
                цветовой_код = value;
                NotifyPropertyChanged ("Цветовой код");
            }
        }
        [ReadOnly (true)]
        public string VIN { get; internal set; }
        [ReadOnly (true)]
        public double Вес { get; internal set; }
        [ReadOnly (true)]
        public double Объем { get; internal set; }
        [DisplayName ("Код водителя")]
        [ReadOnly (true)]
        public int Код_водителя { get; internal set; }
        [DisplayName ("AT")]
        public bool AT {
            get { return at;}
            set {
                if (value == at) return;
                at = value;
                NotifyPropertyChanged ("AT");
            }
        }

        /// <summary>
        /// Backing fields start as Color.Empty and false until a setter assigns them.
        /// </summary>
        Color цветовой_код;
        bool at;

        /// <summary>
        /// The internal constructor limits creation to this assembly and passes the id on to the
        /// base class.
        /// </summary>
        internal Transport (int id): base (id)
        {
        }
    }
}
