namespace GaldaTix.Internal
{
	/// <summary>
	/// Represents data for a progress report event.
	/// </summary>
	/// <remarks>
	/// Unlike <see cref="System.ComponentModel.ProgressChangedEventArgs"/>, the <see cref="ProgressChangedCanCancelEventArgs"/> provides <see cref="Text"/>
	/// property and, what's more, it can be canceled while it is being processed.
	/// </remarks>
	public class ProgressChangedCanCancelEventArgs : System.ComponentModel.CancelEventArgs
	{
		private string _text;
		/// <summary>
		/// A double allows fractional percentages; the value is stored as given, with no check
		/// against 0..100.
		/// </summary>
		private double _progressPercentage;
		/// <summary>
		/// Passed through unchanged and may be null.
		/// </summary>
		private object _userState;

		/// <summary>
		/// Initializes a new instance of the ProgressChangedCanCancelEventArgs class
		/// with the specified <b>text</b>.
		/// </summary>
		/// <param name="text">As value for <see cref="Text"/> property.</param>
		/// <param name="progressPercentage">As value for <see cref="ProgressPercentage"/> property.</param>
		/// <param name="userState">As value for <see cref="UserState"/> property.</param>
		public ProgressChangedCanCancelEventArgs(string text, double progressPercentage, object userState) : base(false)
		{
			this._text				= text;
			this._progressPercentage	= progressPercentage;
			this._userState			= userState;
		}

		/// <summary>
		/// Retrieves some text, associated with this worker task.
		/// </summary>
		public string Text
		{
			get { return _text; }
		}

		/// <summary>
		/// Gets the asynchronous task progress percentage (0..100).
		/// </summary>
		public double ProgressPercentage
		{
			get { return _progressPercentage; }
		}

		/// <summary>
		/// Gets a unique user state.
		/// </summary>
		public object UserState
		{
			get { return _userState; }
		}
	}
}
