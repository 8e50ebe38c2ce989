using DevExpress.XtraEditors;

namespace LORDATIX.UI.Win
{
	/// <summary>A DevExpress image list box that can fit its height to its items.</summary>
	public class DxImageListBox : ImageListBoxControl
	{
		/// <summary>Makes the list exactly as tall as all its items.</summary>
		public void AutoSizeHeight() => this.Height = this.PreferredListHeight;
	}
}
