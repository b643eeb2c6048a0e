/*
 * Immutable record that pairs an item id and its CollapseItemType with a collapsed flag; the
 * constructor fixes all three values and read-only properties expose them.
 */
using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Состояние свёрнут/выброс кластера
	/// </summary>
	sealed class CollapseInfoItem
	{
		public CollapseInfoItem(int id, CollapseItemType itemType, bool collapsed)
		{
			this.id = id;
			this.itemType = itemType;
			this.collapsed = collapsed;
		}

		public int Id
		{
			get { return id; }
		}

		public CollapseItemType ItemType
		{
			get { return itemType; }
		}

		public bool Collapsed
		{
			get { return collapsed; }
		}

		readonly bool collapsed;
		readonly int id;
		readonly CollapseItemType itemType;
	}
}
