namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Линия.
	/// </summary>
	/// <typeparam name="TSequenceData">Тип данных.</typeparam>
	internal sealed class SequenceLine<TSequenceData> where TSequenceData : SequenceDataBase
	{
		/// <summary>
		/// A segment between two sequence points; both ends are fixed once built, and only Selected
		/// can change.
		/// </summary>
		public SequenceLine(SequencePoint<TSequenceData> start, SequencePoint<TSequenceData> end)
		{
			this.start = start;
			this.end = end;
		}

		/// <summary>
		/// Конечная точка.
		/// </summary>
		public SequencePoint<TSequenceData> End
		{
			get { return end; }
		}

		/// <summary>
		/// Начальная точка.
		/// </summary>
		public SequencePoint<TSequenceData> Start
		{
			get { return start; }
		}

		/// <summary>
		/// Признак выбора.
		/// </summary>
		public bool Selected { get; set; }

		private readonly SequencePoint<TSequenceData> start;
		private readonly SequencePoint<TSequenceData> end;
	}
}
