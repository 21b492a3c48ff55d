// Stand-in for the maker's utility library CoveUtil: OmniStore, the in-memory store of items
// that the disk service fills and its clients read. Items form a tree (each item may have a
// parent), are guarded by one lock, and every change is announced by a weak event.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;

namespace CoveUtil.OmniStore
{
	/// <summary>A type whose objects can be kept in a <see cref="Store"/>.</summary>
	public interface IStorable
	{
	}

	public class Store
	{
		readonly object Lock = new object();
		// Item -> parent (null at the top), in insertion order; items compare by reference.
		List<KeyValuePair<IStorable, IStorable>> Items = new List<KeyValuePair<IStorable, IStorable>>();

		readonly WeakHandlers<ItemAddedWeakEventArgs> Added = new WeakHandlers<ItemAddedWeakEventArgs>();
		readonly WeakHandlers<ItemChangedWeakEventArgs> ChangedHandlers = new WeakHandlers<ItemChangedWeakEventArgs>();
		readonly WeakHandlers<ItemRemovedWeakEventArgs> Removed = new WeakHandlers<ItemRemovedWeakEventArgs>();
		readonly WeakHandlers<StoreResetWeakEventArgs> ResetHandlers = new WeakHandlers<StoreResetWeakEventArgs>();

		public event EventHandler<ItemAddedWeakEventArgs> ItemAddedWeak { add { Added.Add(value); } remove { Added.Remove(value); } }
		public event EventHandler<ItemChangedWeakEventArgs> ItemChangedWeak { add { ChangedHandlers.Add(value); } remove { ChangedHandlers.Remove(value); } }
		public event EventHandler<ItemRemovedWeakEventArgs> ItemRemovedWeak { add { Removed.Add(value); } remove { Removed.Remove(value); } }
		public event EventHandler<StoreResetWeakEventArgs> StoreResetWeak { add { ResetHandlers.Add(value); } remove { ResetHandlers.Remove(value); } }

		/// <summary>Counts the changes, so a mirror can tell whether it is behind.</summary>
		public long Revision { get; private set; }

		int IndexOf(IStorable item) => Items.FindIndex(kv => ReferenceEquals(kv.Key, item));

		public void Add(IStorable item, IStorable parent = null)
		{
			lock (Lock)
			{
				if (IndexOf(item) >= 0) throw new InvalidOperationException("The item is already in the store.");
				if (parent != null && IndexOf(parent) < 0) throw new InvalidOperationException("The parent is not in the store.");
				Items.Add(new KeyValuePair<IStorable, IStorable>(item, parent));
				Revision++;
			}
			Added.Raise(this, new ItemAddedWeakEventArgs { StoredType = item.GetType(), Item = item });
		}

		/// <summary>Announces that a stored item's values have changed.</summary>
		public void Update(IStorable item)
		{
			lock (Lock)
			{
				if (IndexOf(item) < 0) throw new InvalidOperationException("The item is not in the store.");
				Revision++;
			}
			ChangedHandlers.Raise(this, new ItemChangedWeakEventArgs { StoredType = item.GetType(), NewItem = item });
		}

		/// <summary>Removes the item and, before it, everything under it.</summary>
		public void Remove(IStorable item)
		{
			foreach (var child in GetChildren(item))
				Remove(child);
			lock (Lock)
			{
				var index = IndexOf(item);
				if (index < 0) return;
				Items.RemoveAt(index);
				Revision++;
			}
			Removed.Raise(this, new ItemRemovedWeakEventArgs { StoredType = item.GetType(), Item = item });
		}

		/// <summary>Replaces the whole content with a deep copy of another store's, as a client mirrors the service.</summary>
		public void CopyFrom(Store source)
		{
			var formatter = new BinaryFormatter();
			using (var stream = new MemoryStream())
			{
				source.UsingLock(() => { formatter.Serialize(stream, source.Items); return Revision = source.Revision; });
				stream.Position = 0;
				var copy = (List<KeyValuePair<IStorable, IStorable>>)formatter.Deserialize(stream);
				lock (Lock) Items = copy;
			}
			ResetHandlers.Raise(this, new StoreResetWeakEventArgs());
		}

		public bool IsInStore(IStorable item)
		{
			lock (Lock) return IndexOf(item) >= 0;
		}

		/// <summary>The item's parent, or null for a top item or one not in the store.</summary>
		public IStorable GetParent(IStorable item)
		{
			lock (Lock)
			{
				var index = IndexOf(item);
				return index < 0 ? null : Items[index].Value;
			}
		}

		public IStorable[] GetChildren(IStorable parent)
		{
			lock (Lock) return Items.Where(kv => ReferenceEquals(kv.Value, parent)).Select(kv => kv.Key).ToArray();
		}

		public T GetFirstChild<T>(IStorable parent) where T : class => GetChildren(parent).OfType<T>().FirstOrDefault();

		/// <summary>Every stored object of type T (of exactly T when exactType).</summary>
		public T[] GetObjects<T>(bool exactType = false) where T : class
		{
			lock (Lock) return Items.Select(kv => kv.Key).OfType<T>().Where(i => !exactType || i.GetType() == typeof(T)).ToArray();
		}

		public T GetFirstObject<T>(bool exactType = false) where T : class => GetObjects<T>(exactType).FirstOrDefault();

		public T UsingLock<T>(Func<T> func)
		{
			using (UsingLockContext())
				return func();
		}

		/// <summary>Holds the store lock until disposed; throws when it cannot be had within the timeout.</summary>
		public IDisposable UsingLockContext(TimeSpan? timeout = null, string purpose = null)
		{
			if (!Monitor.TryEnter(Lock, timeout ?? Timeout.InfiniteTimeSpan))
				throw new TimeoutException("The store lock was not free" + (purpose == null ? "." : " for " + purpose + "."));
			return new LockContext(Lock);
		}

		sealed class LockContext : IDisposable
		{
			object Held;
			public LockContext(object held) { Held = held; }
			public void Dispose()
			{
				var held = Interlocked.Exchange(ref Held, null);
				if (held != null) Monitor.Exit(held);
			}
		}

		public class ItemAddedWeakEventArgs : EventArgs
		{
			public Type StoredType { get; set; }
			public IStorable Item { get; set; }
		}

		public class ItemChangedWeakEventArgs : EventArgs
		{
			public Type StoredType { get; set; }
			public IStorable NewItem { get; set; }
		}

		public class ItemRemovedWeakEventArgs : EventArgs
		{
			public Type StoredType { get; set; }
			public IStorable Item { get; set; }
		}

		public class StoreResetWeakEventArgs : EventArgs
		{
		}
	}
}
