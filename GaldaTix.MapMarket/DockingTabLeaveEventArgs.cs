namespace GaldaTix.MapMarket
{
    using System.ComponentModel;

    using C1.Win.C1Command;

    /// <summary>
    /// Аргументы события, возникающего при уходе с контрола, который имеет механизм запрещения ухода
    /// </summary>
    public sealed class DockingTabLeaveEventArgs : CancelEventArgs {
        /// <summary>
        /// Initializes a new instance of the <see cref="DockingTabLeaveEventArgs"/> class.
        /// </summary>
        /// <param name="newTabPage">The new tab page.</param>
        public DockingTabLeaveEventArgs(C1DockingTabPage newTabPage)
            : base(false) {
            // The base is constructed with Cancel false, so leaving is allowed unless a handler
            // forbids it.
            this.NewTabPage = newTabPage;
        }

        /// <summary>
        /// Gets the new tab page.
        /// </summary>
        /// <value>The new tab page.</value>
        public C1DockingTabPage NewTabPage {
            get; private set; }

        /// <summary>
        /// Gets or sets if can leave
        /// </summary>
        public bool CanLeave {
            get {
                // CanLeave is the inverse view of Cancel; setting either one changes the other.
                return !this.Cancel;
            }

            set {
                this.Cancel = !value;
            }
        }
    }
}
