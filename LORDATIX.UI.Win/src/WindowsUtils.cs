using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using Forms = System.Windows.Forms;

namespace LORDATIX.UI.Win
{
	public static class WindowsUtils
	{
		public static Forms.DialogResult ShowMessageBox(Forms.IWin32Window aoOwner, string asText, string asCaption,
			Forms.MessageBoxButtons aeButtons, Forms.MessageBoxIcon aeIcon)
		{
			return Forms.MessageBox.Show(aoOwner, asText, asCaption, aeButtons, aeIcon);
		}

		/// <summary>Removes and disposes every control of the collection.</summary>
		public static void ClearControls(Forms.Control.ControlCollection aoControls)
		{
			while (aoControls.Count > 0)
			{
				Forms.Control loControl = aoControls[aoControls.Count - 1];
				aoControls.Remove(loControl);
				loControl.Dispose();
			}
		}

		/// <summary>
		/// The Windows Forms form that shows a WPF element: the owner form of its WPFDialogWindow, or the form
		/// holding the ElementHost it is hosted in; null when there is none.
		/// </summary>
		public static Forms.Form FindParentForm(DependencyObject aoElement)
		{
			if (aoElement == null) return null;
			if (Window.GetWindow(aoElement) is WPFDialogWindow loDialog && loDialog.OwnerForm != null) return loDialog.OwnerForm;
			if (!(aoElement is Visual loVisual) || !(PresentationSource.FromVisual(loVisual) is HwndSource loSource)) return null;
			return Forms.Control.FromChildHandle(loSource.Handle)?.FindForm();
		}
	}
}
