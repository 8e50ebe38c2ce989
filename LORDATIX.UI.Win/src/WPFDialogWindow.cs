using System.Windows;
using System.Windows.Interop;
using Forms = System.Windows.Forms;

namespace LORDATIX.UI.Win
{
	/// <summary>A WPF dialog window opened from the Windows Forms program: the form it is shown for owns it.</summary>
	public class WPFDialogWindow : Window
	{
		public Forms.Form OwnerForm { get; set; }

		/// <summary>Shows the window (modeless) owned by the form, so it stays in front of it.</summary>
		public void Show(Forms.Form aoOwner)
		{
			this.OwnerForm = aoOwner;
			if (aoOwner != null) new WindowInteropHelper(this).Owner = aoOwner.Handle;
			this.Show();
		}
	}
}
