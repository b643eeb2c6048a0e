using System;
using C1.Win.C1Command;

namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Информация о закладке контейнера.
	/// </summary>
	public sealed class DockingTabPageInfo
	{
		/// <summary>
		/// Конструктор.
		/// </summary>
		/// <param name="tabPage">Закладка.</param>
		/// <param name="enter">Метод обработки события "вход в закладку".</param>
		/// <param name="leave">Метод обработки события "выход из закладки".</param>
		public DockingTabPageInfo(C1DockingTabPage tabPage, EventHandler<DockingTabEnterEventArgs> enter, EventHandler<DockingTabLeaveEventArgs> leave)
		{
			if (tabPage == null)
				throw new ArgumentNullException("tabPage");
			if (enter == null)
				throw new ArgumentNullException("enter");
			if (leave == null)
				throw new ArgumentNullException("leave");

			TabPage = tabPage;
			// Each of the three arguments is required, so both events always have at least one
			// handler after construction.
			Enter += enter;
			Leave += leave;
		}

		/// <summary>
		/// Закладка контейнера.
		/// </summary>
		public C1DockingTabPage TabPage { get; private set; }

		/// <summary>
		/// Событие "вход в закладку".
		/// </summary>
		public event EventHandler<DockingTabEnterEventArgs> Enter;

		/// <summary>
		/// Событие "выход из закладки".
		/// </summary>
		public event EventHandler<DockingTabLeaveEventArgs> Leave;

		/// <summary>
		/// Вызывает событие "вход".
		/// </summary>
		/// <param name="tab">Закладка.</param>
		public void DoEnter(C1DockingTab tab)
		{
			RaiseEnterEvent(tab);
		}

		/// <summary>
		/// Вызывает событие "выход".
		/// </summary>
		/// <param name="tab">Закладка.</param>
		/// <param name="newPage">Страница, на которую происходит переход.</param>
		/// <returns>Признак отмены выхода.</returns>
		public bool DoLeave(C1DockingTab tab, C1DockingTabPage newPage)
		{
			return RaiseLeaveEvent(tab, newPage);
		}

		private void RaiseEnterEvent(C1DockingTab tab)
		{
			if (Enter != null)
				Enter(tab, new DockingTabEnterEventArgs());
		}

		/// <summary>
		/// The args are created even when there are no handlers, so with no handler the result is
		/// always false and leaving goes ahead.
		/// </summary>
		private bool RaiseLeaveEvent(C1DockingTab tab, C1DockingTabPage newPage)
		{
			DockingTabLeaveEventArgs e = new DockingTabLeaveEventArgs(newPage);
			if (Leave != null)
				Leave(tab, e);

			// The value of Cancel is whatever the handlers set; true tells the caller to block
			// leaving the tab.
			return e.Cancel;
		}
	}
}
