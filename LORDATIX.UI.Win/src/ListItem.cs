using System;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// An entry of a list or combo box: the text shown (also its ToString, for Windows Forms lists), the value it
	/// stands for and an optional group heading. Lists of them sort by text.
	/// </summary>
	public class ListItem<T> : ObservableObject, IComparable
	{
		private string msText;
		private string msGroup;

		public ListItem(string asText, T aoValue)
		{
			this.msText = asText;
			this.Value = aoValue;
		}

		public string Text
		{
			get => this.msText;
			set => this.Set(ref this.msText, value);
		}

		public T Value { get; }

		public string Group
		{
			get => this.msGroup;
			set => this.Set(ref this.msGroup, value);
		}

		public int CompareTo(object aoOther) =>
			string.Compare(this.Text, (aoOther as ListItem<T>)?.Text, StringComparison.CurrentCulture);

		public override string ToString() => this.msText ?? string.Empty;
	}

	/// <summary>A list entry with a check box (Checked) that can also be selected in its list.</summary>
	public class CheckedListItem<T> : ListItem<T>
	{
		private bool mbChecked;
		private bool mbIsSelected;

		public CheckedListItem(string asText, T aoValue) : base(asText, aoValue) { }

		public bool Checked
		{
			get => this.mbChecked;
			set => this.Set(ref this.mbChecked, value);
		}

		public bool IsSelected
		{
			get => this.mbIsSelected;
			set => this.Set(ref this.mbIsSelected, value);
		}
	}
}
