namespace GaldaTix.MapMarket {
    using System;

    /// <summary>
    /// Аргументы события отмены прогресса
    /// </summary>
    public class ProgressCanceledEventArgs : EventArgs {

        /// <summary>
        /// Gets or sets the state of the user.
        /// </summary>
        /// <value>The state of the user.</value>
        public object UserState { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ProgressCanceledEventArgs"/> class.
        /// </summary>
        /// <param name="userState">State of the user.</param>
        public ProgressCanceledEventArgs(object userState) {
            // The user state is kept by reference so a handler can tell which operation was
            // cancelled.
            this.UserState = userState;
        }
    }
}
