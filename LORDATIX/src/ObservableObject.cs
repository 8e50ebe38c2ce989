using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace LORDATIX
{
	/// <summary>Base of objects that tell when a property changes. AllowEvents = False silences it.</summary>
	public class ObservableObject : INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler PropertyChanged;

		public bool AllowEvents { get; set; } = true;

		public virtual void RaisePropertyChanged([CallerMemberName] string propertyName = null)
		{
			if (this.AllowEvents) this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>Stores the value and raises PropertyChanged when it differs; True when it changed.</summary>
		public bool Set<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
		{
			if (EqualityComparer<T>.Default.Equals(field, value)) return false;
			field = value;
			this.RaisePropertyChanged(propertyName);
			return true;
		}

		public bool SetProperty<T>(ref T field, T value, [CallerMemberName] string propertyName = null) => this.Set(ref field, value, propertyName);
	}
}
