/*
 * Collections that raise events when items are added, removed or replaced, or when an item's
 * property changes. ItemWatcher subscribes one callback to each item's change event, trying
 * INotifyPropertyChanged first and the typed interface second. The two observable collections call
 * Watch after every insert and Unwatch before an item is replaced, removed or cleared, so an item
 * that has left no longer reaches the collection. ObservableKeyedCollection also raises its own
 * CollectionChanged events, and AllowNotifications gates both of its events.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;

namespace LORDATIX.Collections
{
	/// <summary>An item that names its own key in a keyed collection.</summary>
	public interface IKey<T>
	{
		T Key { get; }
	}

	/// <summary>Watches the property changes of items and hands them to a callback.</summary>
	internal sealed class ItemWatcher<T>
	{
		private readonly Action<T, PropertyChangedEventArgs> moCallback;

		internal ItemWatcher(Action<T, PropertyChangedEventArgs> aoCallback) { this.moCallback = aoCallback; }

		/// <summary>
		/// The sender is cast back to T, so an item must raise the event with a T as sender.
		/// </summary>
		private void OnChanged(object sender, PropertyChangedEventArgs e) => this.moCallback((T)sender, e);

		private void OnTypedChanged(T sender, PropertyChangedEventArgs e) => this.moCallback(sender, e);

		internal void Watch(T aoItem)
		{
			// An item implementing both interfaces is watched only through INotifyPropertyChanged.
			// Unwatch tests in the same order, so the handler it removes is the one that was
			// added.
			if (aoItem is INotifyPropertyChanged loItem) loItem.PropertyChanged += this.OnChanged;
			else if (aoItem is ITypedNotifyPropertyChanged<T> loTyped) loTyped.PropertyChanged += this.OnTypedChanged;
		}

		internal void Unwatch(T aoItem)
		{
			if (aoItem is INotifyPropertyChanged loItem) loItem.PropertyChanged -= this.OnChanged;
			else if (aoItem is ITypedNotifyPropertyChanged<T> loTyped) loTyped.PropertyChanged -= this.OnTypedChanged;
		}
	}

	/// <summary>An observable collection that also reports the property changes of its items.</summary>
	public class ObservableItemCollection<T> : ObservableCollection<T>
	{
		private readonly ItemWatcher<T> moWatcher;

		public ObservableItemCollection()
		{
			this.moWatcher = new ItemWatcher<T>(this.OnItemPropertyChanged);
		}

		public ObservableItemCollection(IEnumerable<T> aoItems) : base(aoItems)
		{
			this.moWatcher = new ItemWatcher<T>(this.OnItemPropertyChanged);
			// Items passed to the base constructor are copied in without going through InsertItem,
			// so they are watched here.
			foreach (T loItem in this.Items) this.moWatcher.Watch(loItem);
		}

		/// <summary>Raised when a property of an item changes (sender = the item).</summary>
		public event GenericEventHandler<T, PropertyChangedEventArgs> ItemPropertyChanged;

		protected virtual void OnItemPropertyChanged(T aoItem, PropertyChangedEventArgs e) => this.ItemPropertyChanged?.Invoke(aoItem, e);

		protected override void InsertItem(int index, T item)
		{
			base.InsertItem(index, item);
			this.moWatcher.Watch(item);
		}

		protected override void SetItem(int index, T item)
		{
			// This runs before base.SetItem, because only then does this[index] still hold the
			// outgoing item.
			this.moWatcher.Unwatch(this[index]);
			base.SetItem(index, item);
			this.moWatcher.Watch(item);
		}

		protected override void RemoveItem(int index)
		{
			this.moWatcher.Unwatch(this[index]);
			base.RemoveItem(index);
		}

		protected override void ClearItems()
		{
			// Handlers are detached before base.ClearItems empties Items, since afterwards the old
			// items can no longer be reached.
			foreach (T loItem in this.Items) this.moWatcher.Unwatch(loItem);
			base.ClearItems();
		}
	}

	/// <summary>
	/// A keyed collection that reports changes of its contents (CollectionChanged) and of its items'
	/// properties (PropertyChanged, sender = the item). AllowNotifications = False silences both.
	/// The key of an item is its IKey key unless a derived class says otherwise.
	/// </summary>
	public class ObservableKeyedCollection<TKey, TItem> : KeyedCollection<TKey, TItem>, INotifyCollectionChanged
	{
		private readonly ItemWatcher<TItem> moWatcher;

		public ObservableKeyedCollection()
		{
			this.moWatcher = new ItemWatcher<TItem>(this.OnItemPropertyChanged);
		}

		public bool AllowNotifications { get; set; } = true;

		public event NotifyCollectionChangedEventHandler CollectionChanged;

		public event GenericEventHandler<TItem, PropertyChangedEventArgs> PropertyChanged;

		protected override TKey GetKeyForItem(TItem item)
		{
			// KeyedCollection asks for the key on every insert, so adding an item that doesn't
			// name its key throws here.
			if (item is IKey<TKey> loKeyed) return loKeyed.Key;
			throw new InvalidOperationException($"{typeof(TItem).Name} does not name its key.");
		}

		public bool TryGetValue(TKey aoKey, out TItem aoItem)
		{
			aoItem = default(TItem);
			// A null key returns false instead of reaching the dictionary lookup.
			if (aoKey == null) return false;
			// The base builds no lookup dictionary while it holds too few items, so in that case
			// items are compared by key one at a time.
			if (this.Dictionary != null) return this.Dictionary.TryGetValue(aoKey, out aoItem);
			foreach (TItem loItem in this.Items)
			{
				if (EqualityComparer<TKey>.Default.Equals(this.GetKeyForItem(loItem), aoKey)) { aoItem = loItem; return true; }
			}
			return false;
		}

		protected virtual void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
		{
			// While notifications are off, events are dropped rather than queued; turning them
			// back on replays nothing.
			if (this.AllowNotifications) this.CollectionChanged?.Invoke(this, e);
		}

		protected virtual void OnItemPropertyChanged(TItem aoItem, PropertyChangedEventArgs e)
		{
			if (this.AllowNotifications) this.PropertyChanged?.Invoke(aoItem, e);
		}

		protected override void InsertItem(int index, TItem item)
		{
			base.InsertItem(index, item);
			// Watching starts after base.InsertItem, so an insert that throws (a duplicate key,
			// for example) leaves the item unwatched and raises no event.
			this.moWatcher.Watch(item);
			this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item, index));
		}

		protected override void SetItem(int index, TItem item)
		{
			// The old item is captured before the replacement so the Replace event can carry it.
			TItem loOld = this[index];
			this.moWatcher.Unwatch(loOld);
			base.SetItem(index, item);
			this.moWatcher.Watch(item);
			this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, item, loOld, index));
		}

		protected override void RemoveItem(int index)
		{
			TItem loOld = this[index];
			this.moWatcher.Unwatch(loOld);
			base.RemoveItem(index);
			this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, loOld, index));
		}

		protected override void ClearItems()
		{
			foreach (TItem loItem in this.Items) this.moWatcher.Unwatch(loItem);
			base.ClearItems();
			// A clear is reported as Reset, with no list of the removed items.
			this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
		}
	}

	/// <summary>A collection that can sort its items (by their IComparable order).</summary>
	public class SortableCollection<T> : Collection<T>
	{
		public void Sort() => this.Sort(Comparer<T>.Default);

		public void Sort(IComparer<T> aoComparer)
		{
			// When the inner store is a List<T>, it is sorted in place. Otherwise the items are
			// copied, sorted and written back through Items, which bypasses SetItem and its
			// overrides.
			if (this.Items is List<T> loList) loList.Sort(aoComparer);
			else
			{
				T[] laItems = this.Items.ToArray();
				Array.Sort(laItems, aoComparer);
				for (int i = 0; i < laItems.Length; i++) this.Items[i] = laItems[i];
			}
		}
	}

	/// <summary>Walks a list from its last item to its first, so items can be removed on the way.</summary>
	public class CollectionReverseEnumerator<T> : IEnumerable<T>
	{
		private readonly IList<T> moList;

		public CollectionReverseEnumerator(IList<T> aoList)
		{
			this.moList = aoList ?? throw new ArgumentNullException(nameof(aoList));
		}

		public IEnumerator<T> GetEnumerator()
		{
			for (int i = this.moList.Count - 1; i >= 0; i--)
			{
				// This check skips indexes past the end when items were removed between yields.
				// Example: with 5 items, the caller removes items 3 and 4 while at index 4; the
				// count drops to 3, index 3 is skipped and index 2 is yielded next.
				if (i < this.moList.Count) yield return this.moList[i];
			}
		}

		IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
	}
}
