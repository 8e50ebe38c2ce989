using System.Linq;
using DevExpress.XtraEditors;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// A DevExpress drop-down list whose items are ListItem(Of String): a text shown and a key kept.
	/// </summary>
	public class DXComboBox3 : ComboBoxEdit
	{
		/// <summary>The selected item, or null when none is selected.</summary>
		public ListItem<string> SelectedStringItem => this.SelectedItem as ListItem<string>;

		public void Clear() => this.Properties.Items.Clear();

		public void AddItem(string asText, string asValue) => this.Properties.Items.Add(new ListItem<string>(asText, asValue));

		public bool ContainsListItem(string asValue) => this.IndexOfValue(asValue) >= 0;

		/// <summary>Selects the item holding asValue; nothing changes when there is none.</summary>
		public void SetCurrentItem(string asValue)
		{
			int liIndex = this.IndexOfValue(asValue);
			if (liIndex >= 0) this.SelectedIndex = liIndex;
		}

		private int IndexOfValue(string asValue)
		{
			var laItems = this.Properties.Items.ToList();
			return laItems.FindIndex(o => o is ListItem<string> li && li.Value == asValue);
		}
	}
}
