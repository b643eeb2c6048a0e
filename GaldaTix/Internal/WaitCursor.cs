using System;
using System.Windows.Forms;

namespace GaldaTix.Internal
{
	/**
	 * <summary>Реализует временное изменение формы курсора на форме приложения.</summary>
	 * 
	 * <remarks>Данный класс удобно использовать в моментах ожидания коротких сетевых операций или при
	 * больших вычислениях, вычисляющих проценты выполнения.
	 * 
	 * <para>Абстракция в виде класса <b>WaitCursor</b> упрощает антипаттерн *Навешивание костыля после
	 * ожидания, с последующим его удалением после операции*.
	 * Пример кода был таким:
	 * 
	 * <code>
	 * m_wndMain.UseWaitCursor = true;
	 * Cursor.Current = Cursors.WaitCursor;
	 * // Выполнение операции, занимающей продолжительное время.
	 * m_wndMain.UseWaitCursor = false;
	 * </code>
	 * 
	 * <code>
	 * WaitCursor wc;
	 * using(wc = new WaitCursor(m_wndMain))
	 * {
	 *     // Выполнение операции, занимающей продолжительное время.
	 * }
	 * </code>
	 * </para>
	 * </remarks>
	 */
	public class WaitCursor : IDisposable
	{
		/// <summary>
		/// Same scheme as AppWaitCursor, but it acts on one control's UseWaitCursor rather than the
		/// whole application.
		/// </summary>
		private Control _ctl;
		private bool _useWaitCursor;

		/// <summary> Создает новый экземпляр класса <b>WaitCursor</b>.</summary>
		/// <param name="ctl">Контрол, в атрибуты которого будет происходить обращение.</param>
		/// <exception cref="ArgumentNullException" />
		public WaitCursor(Control ctl)
		{
			if(ctl == null)
				throw new ArgumentNullException("ctl");

			_ctl = ctl;
			// Only the scope that turned the wait cursor on turns it off, so nested scopes on the
			// same control must end in reverse order.
			_useWaitCursor = ctl.UseWaitCursor;
			if(!_useWaitCursor)
			{
				ctl.UseWaitCursor	= true;
				// Cursor.Current changes the pointer at once; UseWaitCursor keeps it while the
				// pointer is over the control.
				Cursor.Current		= Cursors.WaitCursor;
			}

			// DoEvents lets the change show before the caller blocks; pending handlers can run
			// here.
			Application.DoEvents();
		}

		/// <summary> Возвращает текущий курсор в исходное состояние.</summary>
		public void Dispose()
		{
			if(!_useWaitCursor)
				_ctl.UseWaitCursor	= false;

			Application.DoEvents();
			GC.SuppressFinalize(this);
		}
	}
}
