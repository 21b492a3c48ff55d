// Stand-in for the maker's utility library CoveUtil: DataInfo.BaseDataInfo, the base of the view
// models that show stored items and follow the store's changes.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using CoveUtil.OmniStore;

namespace CoveUtil.DataInfo
{
	public abstract class BaseDataInfo : INotifyPropertyChanged
	{
		readonly List<Type> WatchTypes = new List<Type>();

		protected BaseDataInfo(Store store)
		{
			Store = store;
			Store.ItemAddedWeak += Store_ItemAdded;
			Store.ItemChangedWeak += Store_ItemChanged;
			Store.ItemRemovedWeak += Store_ItemRemoved;
			Store.StoreResetWeak += Store_Reset;
		}

		public event PropertyChangedEventHandler PropertyChanged;

		protected Store Store { get; }

		/// <summary>When false (the default), RaiseChanged drops names that are no property of this type.</summary>
		public bool NoFilter { get; set; }

		/// <summary>Stored objects of type T (or derived) that are added, changed or removed make this data info raise its changes.</summary>
		protected void RegisterWatchType<T>() => WatchTypes.Add(typeof(T));

		/// <summary>Raises the given properties; with none, all of them.</summary>
		protected void RaiseChanged(params string[] names)
		{
			if (names.Length == 0) names = new[] { "" };
			foreach (var name in names)
				if (NoFilter || name == "" || GetType().GetProperty(name) != null)
					PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
		}

		/// <summary>Called for each change of a watched type and on a store reset; raises every property.</summary>
		protected virtual void OnWatchedChanged() => RaiseChanged();

		void Watched(Type type)
		{
			if (WatchTypes.Exists(t => t.IsAssignableFrom(type))) OnWatchedChanged();
		}

		void Store_ItemAdded(object sender, Store.ItemAddedWeakEventArgs e) => Watched(e.StoredType);
		void Store_ItemChanged(object sender, Store.ItemChangedWeakEventArgs e) => Watched(e.StoredType);
		void Store_ItemRemoved(object sender, Store.ItemRemovedWeakEventArgs e) => Watched(e.StoredType);
		void Store_Reset(object sender, Store.StoreResetWeakEventArgs e) => OnWatchedChanged();
	}
}
