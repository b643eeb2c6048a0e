namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Информация по выделенному объекту (событию) в планировщиках для MapView
	/// </summary>
	public sealed class AgentsScheduleJobsSelectionInfo
	{
		/// <summary>
		/// Immutable selection snapshot; the array is stored as passed, so the caller must not
		/// change it afterwards.
		/// </summary>
		public AgentsScheduleJobsSelectionInfo
			(int nodeTopRow, int nodeType, string nodeText, string parentNodeWeekDay, int[] clientRows)
		{
			this.nodeTopRow = nodeTopRow;
			this.nodeType = nodeType;
			this.nodeText = nodeText;
			this.parentNodeWeekDay = parentNodeWeekDay;
			this.clientRows = clientRows;
		}

		#region Выборки

		public int NodeTopRow
		{
			get { return nodeTopRow; }
		}

		/// <summary>
		/// Выбранный день недели
		/// </summary>
		public string ParentNodeWeekDay
		{
			get { return parentNodeWeekDay; }
		}

		/// <summary>
		/// Строки выбранного торгового агента
		/// </summary>
		public int[] ClientRows
		{
			get { return clientRows; }
		}

		public string NodeText
		{
			get { return nodeText; }
		}

		public int NodeType
		{
			get { return nodeType; }
		}

		#endregion

		#region Поля

		readonly int nodeTopRow;
		readonly int[] clientRows;
		readonly string nodeText;
		readonly string parentNodeWeekDay;
		readonly int nodeType;

		#endregion
	}
}
