using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// Base of the program's view models: property change notification (ObservableObject), validation errors
	/// per property for WPF bindings (INotifyDataErrorInfo) and the Ready flag by which a view model tells
	/// loading (False: setters only store values) from editing (True, the default).
	/// </summary>
	public class ViewModelBase2 : ObservableObject, INotifyDataErrorInfo
	{
		private readonly Dictionary<string, List<string>> moErrors;

		public ViewModelBase2() : this(0) { }

		/// <param name="aiErrorCapacity">How many properties are expected to carry errors.</param>
		public ViewModelBase2(int aiErrorCapacity)
		{
			this.moErrors = new Dictionary<string, List<string>>(aiErrorCapacity);
		}

		public bool Ready { get; set; } = true;

		public bool HasErrors => this.moErrors.Count > 0;

		public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;

		/// <summary>The errors of one property; all errors for a null or empty name.</summary>
		public IEnumerable GetErrors(string asPropertyName)
		{
			if (string.IsNullOrEmpty(asPropertyName)) return this.moErrors.Values.SelectMany(l => l).ToList();
			return this.moErrors.TryGetValue(asPropertyName, out List<string> loList) ? loList.ToList() : new List<string>();
		}

		/// <summary>Adds the message to the property's errors unless it is there already.</summary>
		protected void AddError(string asMessage, string asPropertyName)
		{
			if (!this.moErrors.TryGetValue(asPropertyName, out List<string> loList))
				this.moErrors[asPropertyName] = loList = new List<string>();
			if (loList.Contains(asMessage)) return;
			loList.Add(asMessage);
			this.ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(asPropertyName));
		}

		/// <summary>Removes exactly this message from the property's errors.</summary>
		protected void RemoveError(string asMessage, string asPropertyName)
		{
			if (!this.moErrors.TryGetValue(asPropertyName, out List<string> loList) || !loList.Remove(asMessage)) return;
			if (loList.Count == 0) this.moErrors.Remove(asPropertyName);
			this.ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(asPropertyName));
		}
	}
}
