using System.Windows;
using LORDATIX.Collections;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// A checkable WPF list entry that can be hidden (Visibility) and is keyed by its value in keyed collections.
	/// </summary>
	public class CheckableItemWPF<T> : ListItem<T>, IKey<T>
	{
		private bool mbChecked;
		private Visibility meVisibility = Visibility.Visible;

		public CheckableItemWPF(string asText, T aoValue) : base(asText, aoValue) { }

		public T Key => this.Value;

		public bool Checked
		{
			get => this.mbChecked;
			set => this.Set(ref this.mbChecked, value);
		}

		public Visibility Visibility
		{
			get => this.meVisibility;
			set => this.Set(ref this.meVisibility, value);
		}
	}
}
