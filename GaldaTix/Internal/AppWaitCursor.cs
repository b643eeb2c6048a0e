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
	 * <para>Абстракция в виде класса <b>AppWaitCursor</b> упрощает антипаттерн *Навешивание костыля после
	 * ожидания, с последующим его удалением после операции*.
	 * Пример кода был таким:
	 * 
	 * <code>
	 * Application.UseWaitCursor = true;
	 * Cursor.Current = Cursors.WaitCursor;
	 * // Выполнение операции, занимающей продолжительное время.
	 * Application.UseWaitCursor = false;
	 * </code>
	 * </para>
	 * </remarks>
	 */
	public class AppWaitCursor : IDisposable
	{
		/// <summary>
		/// Whether the wait cursor was already on before this scope. Only a scope that turned it on
		/// turns it off, so nested scopes leave it on until the outermost one ends.
		/// </summary>
		private readonly bool useWaitCursor;
		
		/// <summary> Создает новый экземпляр класса <b>AppWaitCursor</b>.</summary>
		public AppWaitCursor()
		{
			useWaitCursor = Application.UseWaitCursor;
			if(!useWaitCursor)
			{
				Application.UseWaitCursor = true;
				Cursor.Current = Cursors.WaitCursor;
			}

			// DoEvents processes pending messages so the cursor change shows before the caller
			// blocks; other queued handlers can run here.
			Application.DoEvents();
		}

		/// <summary> Возвращает текущий курсор в исходное состояние.</summary>
		public void Dispose()
		{
			if(!useWaitCursor)
				Application.UseWaitCursor = false;
			
			Application.DoEvents();
			GC.SuppressFinalize(this);
		}
	}
}
