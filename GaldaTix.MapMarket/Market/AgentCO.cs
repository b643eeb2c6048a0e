/*
 * Presents one Agent as a table row and builds the map markers for its committed orders. The
 * constructor stores the client and order arrays and subscribes to the agent's PropertyChanged so
 * that Цвет changes show up on this row. It also turns each committed location into a
 * MapViewCommitedOrderItem coloured with the agent's current Цвет. Most other members read
 * straight through to the agent or to the stored arrays.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket.Market
{
    public class AgentCO : TableItem
    {
        private readonly Agent baseAgent;
        private bool @checked;
        /// <summary>
        /// idClients and orderDate are parallel, so position i in one matches position i in the
        /// other, and indexCommitedClients holds positions into both.
        /// </summary>
        private readonly int[] idClients;
        private readonly DateTime[] orderDate;

        /// <summary>
        /// commitedOrderDate alone decides IsHaveCommitedGpsData, while the length of
        /// commitedOrderLocation sets how many map items are built.
        /// </summary>
        private readonly DateTime[] commitedOrderDate;
        private readonly GeoPoint[] commitedOrderLocation;
        private readonly int[] indexCommitedClients;

        /// <summary>
        /// Passes empty order and commited arrays, so IsHaveCommitedGpsData is false and
        /// MapViewItems stays an empty list.
        /// </summary>
        internal AgentCO(Agent baseAgent, int[] idClients)
            : this(baseAgent, idClients, new DateTime[0], new GeoPoint[0], new DateTime[0], new int[0])
        {
        }

        /// <summary>
        /// The arrays are stored as passed, not copied. commitedOrderLocation and
        /// indexCommitedClients are read with the same index j, so indexCommitedClients needs at
        /// least as many entries as commitedOrderLocation, and every index must be valid in
        /// idClients and orderDate.
        /// </summary>
        internal AgentCO(Agent baseAgent, int[] idClients, DateTime[] orderDate, GeoPoint[] commitedOrderLocation,
            DateTime[] commitedOrderDate, int[] indexCommitedClients) : base(baseAgent.Id)
        {
            this.baseAgent = baseAgent;
            this.idClients = idClients;
            this.orderDate = orderDate;
            this.commitedOrderLocation = commitedOrderLocation;
            this.commitedOrderDate = commitedOrderDate;
            this.indexCommitedClients = indexCommitedClients;

            this.baseAgent.PropertyChanged += new PropertyChangedEventHandler(this.BaseAgentPropertyChanged);

            // The list is created before the early return, so MapViewItems is never null, even
            // without committed data.
            MapViewItems = new System.Collections.Generic.List<MapViewCommitedOrderItem>();

            if (!IsHaveCommitedGpsData)
                return;

            // Example: with indexCommitedClients {2, 0}, item 0 gets idClients[2] and
            // orderDate[2], and item 1 gets idClients[0] and orderDate[0]. Each item receives only
            // the Цвет value at construction, not the agent itself.
            for (int j = 0; j < commitedOrderLocation.Length; j++)
            {
                MapViewItems.Add(new MapViewCommitedOrderItem(this.baseAgent.Цвет, commitedOrderLocation[j], MapViewItemFilter.CommitedItem,
                    idClients[indexCommitedClients[j]], orderDate[indexCommitedClients[j]]));
            }
        }

        /// <summary>
        /// Forwards only Цвет changes from the wrapped agent, under the same property name.
        /// </summary>
        void BaseAgentPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Цвет")
                NotifyPropertyChanged("Цвет");
        }

        [ReadOnly(true)]
        [DisplayName("Код торгового агента")]
        public int Код_торгового_агента
        {
            get
            {
                return Id;
            }
        }

        [ReadOnly(true)]
        [DisplayName("ФИО агента")]
        public string Фио_агента
        {
            get
            {
                return baseAgent.Фио_агента;
            }
        }

        public Color Цвет
        {
            get
            {
                return baseAgent.Цвет;
            }
            set
            {
                // Skips the write when the colour is unchanged; any notification the agent raises
                // for Цвет reaches this row through BaseAgentPropertyChanged.
                if (baseAgent.Цвет != value)
                    baseAgent.Цвет = value;
            }
        }

        [Browsable(false)]
        public int[] IdClient { get { return idClients; } }

        [Browsable(false)]
        public DateTime[] OrderDate { get { return orderDate; } }

        [DisplayName("Активный")]
        public bool Checked { get { return @checked; }
            set
            {
                // Notifies only on an actual change, and uses the display name Активный rather
                // than the property name.
                if (@checked == value)
                    return;
                @checked = value;
                NotifyPropertyChanged("Активный"); } }
        [Browsable(false)]
        public bool IsHaveCommitedGpsData { get { return commitedOrderDate.Length != 0; } }

        [Browsable(false)]
        public DateTime[] CommitedOrderDate { get { return commitedOrderDate; } }

        [Browsable(false)]
        public GeoPoint[] CommitedOrderLocation { get { return commitedOrderLocation; } }
        
        [Browsable(false)]
        public int[] IndexCommitedClients { get { return indexCommitedClients; } }

        [Browsable(false)]
        public System.Collections.Generic.IList<MapViewCommitedOrderItem> MapViewItems { get; private set; }
    }
}
