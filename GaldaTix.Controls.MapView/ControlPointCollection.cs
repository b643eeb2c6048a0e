/*
 * Holds exactly thirty control point slots in a fixed array, and the indexer is the only way to
 * reach them. The first two constructors fill every slot with a default ControlPoint instead of
 * null. The copy constructor reads the source through its indexer, so the copy shares the same
 * ControlPoint objects as its source.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace GaldaTix.Controls.MapView
{
	public class ControlPointCollection : IEnumerable<ControlPoint>
	{
		public ControlPointCollection()
		{
			InitializeCpsArray();
		}

		public ControlPointCollection(ControlPoint[] cps)
		{
			if (cps == null)
				throw new ArgumentNullException("cps");

			// An array of 5 fills slots 0 to 4, and slots 5 to 29 keep fresh defaults; an empty
			// array or one longer than MaxCount is rejected.
			if (cps.Length > MaxCount || cps.Length == 0)
				throw new ArgumentException("cps");

			InitializeCpsArray();

			for (int i = 0; i < cps.Length; ++i)
				this.cps[i] = cps[i];
		}

		public ControlPointCollection(ControlPointCollection cps)
		{
			if (cps == null)
				throw new ArgumentNullException("cps");

			for (int i = 0; i < ControlPointCollection.MaxCount; ++i)
				this.cps[i] = cps[i];
		}

		public ControlPoint this[int index]
		{
			get
			{
				if (index < 0 || index >= MaxCount)
					throw new IndexOutOfRangeException();
				return this.cps[index];
			}

			set
			{
				if (index < 0 || index >= MaxCount)
					throw new IndexOutOfRangeException();
				this.cps[index] = value;
			}
		}

		#region IEnumerable<ControlPoint> Members

		public IEnumerator<ControlPoint> GetEnumerator()
		{
			// Enumerates a snapshot list, so setting a slot during a foreach does not change the
			// running loop.
			return new List<ControlPoint>(cps).GetEnumerator();
		}

		#endregion

		#region IEnumerable Members

		IEnumerator IEnumerable.GetEnumerator()
		{
			return cps.GetEnumerator();
		}

		#endregion

		private readonly ControlPoint[] cps = new ControlPoint[MaxCount];
		public const int MaxCount = 30;

		private void InitializeCpsArray()
		{
			for (int i = 0; i < cps.Length; ++i)
				cps[i] = new ControlPoint();
		}
	}
}
