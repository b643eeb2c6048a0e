using System;
using System.Collections.Generic;
using System.Drawing;

namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Класс MapViewClientItemTransportData содержит информацию о загрузке и автомобилях,
	/// назначенных для каждой отдельно взятой точки.
	/// </summary>
	public sealed class MapViewClientItemTransportData
	{
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="changing">Метод уведомления о начале изменения.</param>
		/// <param name="changed">Метод уведомления об окончании изменения.</param>
		public MapViewClientItemTransportData(RaiseChanging changing, RaiseChanged changed)
		{
			// Both callbacks are required, because setting NaklCount calls them without checking
			// for null.
			if (changing == null)
				throw new ArgumentNullException("changing");
			if (changed == null)
				throw new ArgumentNullException("changed");

			changingCallback = changing;
			changedCallback = changed;
		}

		public float AllocatedWeight { get { return allocatedWeight; } }

		public float AllocatedCapacity { get { return allocatedCapacity; } }
		
		public float FreeWeight { get { return freeWeight; } }

		public float FreeCapacity { get { return freeCapacity; } }

		/// <summary>
		/// Only this setter raises the change notifications; the Add methods and ResetData change
		/// values silently.
		/// </summary>
		public int NaklCount { 
			get { return naklCount; }
			set {
				changingCallback();
				naklCount = value;
				changedCallback();
			}
		}

		/// <summary>
		/// Возвращает количество разных цветов автомобилей, присвоенных данной точке.
		/// </summary>
		public int TransportCount { get { return transportMap.Count; } }

		/// <summary>
		/// Возвращает массив цветов автомобилей, присвоенных данной точке.
		/// </summary>
		public int[] TransportsColor { get { 
				// Keys are ARGB colour values; the count stored for each key is how many times
				// AddTransport was called with that colour.
				int[] colors = new int[transportMap.Keys.Count];
				transportMap.Keys.CopyTo(colors, 0);
				return colors;
		} }
		
		/// <summary>
		/// Возвращает количество назначений точки. 
		/// </summary>
		public int AllocatedCount { get { return allocatedCount; } }

		/// <summary>
		/// Возвращает массив кодов автомобилей, присвоенных данной точке.
		/// </summary>
		public int[] GetTransportId()
		{
			return transportIdList.ToArray();
		}

		/// <summary>
		/// Добавляет данные автомобиля.
		/// </summary>
		/// <param name="idTransport">Код автомобиля.</param>
		/// <param name="transportColor">Цвет автомобиля.</param>
		public void AddTransport(int idTransport, Color transportColor)
		{
			// The id list keeps no duplicates, but the colour count still goes up on a repeated
			// id.
			if (!transportIdList.Contains(idTransport))
				transportIdList.Add(idTransport);

			int transportCount;
			int transportColorArgb = transportColor.ToArgb();
			if (transportMap.TryGetValue(transportColorArgb, out transportCount))
				transportMap[transportColorArgb] = transportCount + 1;
			else
				transportMap[transportColorArgb] = 1;
		}
		/// <summary>
		/// Сбросить все
		/// </summary>
		public void ResetData()
		{
			transportMap.Clear();
			transportIdList.Clear();
			allocatedCapacity = 0;
			allocatedWeight = 0;
			allocatedCount = 0;
			freeCapacity = 0;
			freeWeight = 0;
			naklCount = 0;
		}

		/// <summary>
		/// Увеличивает количество назначений точки.
		/// </summary>
		public void IncreaseAllocated() { allocatedCount++; }

		/// <summary>
		/// Добавить вес к назначенному весу
		/// </summary>
		public void AddAllocatedWeight(float weight)
		{
			allocatedWeight += weight;
		}
		/// <summary>
		/// Добавить объем к назначенному объему
		/// </summary>
		public void AddAllocatedCapacity(float capacity)
		{
			allocatedCapacity += capacity;
		}
		/// <summary>
		/// Добавить вес к свободному весу
		/// </summary>
		public void AddFreeWeight(float weight)
		{
			freeWeight += weight;
		}
		/// <summary>
		/// Добавить объем к свободному объему
		/// </summary>
		public void AddFreeCapacity(float capacity)
		{
			freeCapacity += capacity;
		}

		private float allocatedWeight;
		private float allocatedCapacity;
		private float freeWeight;
		private float freeCapacity;

		private int naklCount = 0;
		private int allocatedCount = 0;

		private readonly Dictionary<int,int> transportMap = new Dictionary<int,int>();
		private readonly List<int> transportIdList = new List<int>();
		private readonly RaiseChanging changingCallback;
		private readonly RaiseChanged changedCallback;
	}
}
