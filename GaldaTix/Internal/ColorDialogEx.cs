using System;
using System.Runtime.Versioning;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Security.Permissions;
using System.Windows.Forms;
using GaldaTix.Win32;

namespace GaldaTix.Internal
{
	/// <summary>
	/// Represents a common ColorDialogEx with extended functionality, that enabling to change some
	/// caption at SelectColor form.
	/// </summary>
	public sealed class ColorDialogEx : ColorDialog
	{
		/// <summary>
		/// Initializes a new instance of the ColorDialogEx class.
		///
		/// the dialog's <see cref="Title"/> is set to an empty string.
		/// </summary>
		public ColorDialogEx()
		{
			// With an empty Title, the hook leaves the system caption in place.
			this.Title = String.Empty;
		}

		/// <summary>
		/// Gets or sets caption text when select color dialog will be open.
		/// </summary>
		[Browsable(true),
		Description("The title that will be displayed on the dialog when it's shown."),
		Category("Appearance")]
		public string Title
		{
			get;
			set;
		}

		[SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.UnmanagedCode)]
		protected override IntPtr HookProc(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam)
		{
			// WM_INITDIALOG arrives once, after the dialog window exists and before it is shown,
			// so the caption is set before the user sees it.
			if(msg == GaldaTix.Win32.User32.WM_INITDIALOG)
				if(!String.IsNullOrEmpty(Title))
					User32.SetWindowText(hWnd, Title);

			// The base hook still runs, which keeps the dialog's default handling.
			return base.HookProc(hWnd, msg, wparam, lparam);
		}

		/// <summary>
		/// Mono runs no hook: its dialog is a managed form, whose handle it passes here before
		/// showing it, so the caption is set on that form.
		/// </summary>
		protected override bool RunDialog(IntPtr hwndOwner)
		{
			if(Type.GetType("Mono.Runtime") != null && !String.IsNullOrEmpty(Title) && Control.FromHandle(hwndOwner) is Form)
				Control.FromHandle(hwndOwner).Text = Title;
			return base.RunDialog(hwndOwner);
		}
	}
}
