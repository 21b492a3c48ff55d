// Stand-in for the maker's utility library CoveUtil: OmniStore.Accessors.SingleItem, which
// follows the one stored object of a type and tells when it is added, changed or removed.
using System;

namespace CoveUtil.OmniStore.Accessors
{
	public class ChangedEventArgs : EventArgs
	{
	}

	public class SingleItem<T> where T : class
	{
		public delegate void ChangedEventHandler(SingleItem<T> sender, ChangedEventArgs e);

		readonly Store Store;
		readonly bool ExactType;

		public event ChangedEventHandler Changed;

		public SingleItem(Store store, bool exactType = false)
		{
			Store = store;
			ExactType = exactType;
			Store.ItemAddedWeak += Store_ItemAdded;
			Store.ItemChangedWeak += Store_ItemChanged;
			Store.ItemRemovedWeak += Store_ItemRemoved;
			Store.StoreResetWeak += Store_Reset;
		}

		/// <summary>The first stored object of type T, or null when the store has none.</summary>
		public T Item => Store.GetFirstObject<T>(ExactType);

		bool Follows(Type type) => ExactType ? type == typeof(T) : typeof(T).IsAssignableFrom(type);

		void Store_ItemAdded(object sender, Store.ItemAddedWeakEventArgs e) { if (Follows(e.StoredType)) OnChanged(); }
		void Store_ItemChanged(object sender, Store.ItemChangedWeakEventArgs e) { if (Follows(e.StoredType)) OnChanged(); }
		void Store_ItemRemoved(object sender, Store.ItemRemovedWeakEventArgs e) { if (Follows(e.StoredType)) OnChanged(); }
		void Store_Reset(object sender, Store.StoreResetWeakEventArgs e) => OnChanged();

		protected virtual void OnChanged() => Changed?.Invoke(this, new ChangedEventArgs());
	}
}
