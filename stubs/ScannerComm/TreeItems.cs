// Stand-in for the disk service's client library ScannerComm: StoreAccessors.TreeItems, views of a
// stored item together with the items stored under it. Each accessor reads the store when asked.
using System;
using CoveUtil.OmniStore;

namespace ScannerComm.StoreAccessors
{
	public class TreeItem<T> where T : class, IStorable
	{
		public TreeItem(Store store, T value)
		{
			Store = store;
			Value = value;
		}

		public Store Store { get; }
		public T Value { get; }

		protected ChildAccessor<TNode> Child<TChild, TNode>(Func<TChild, TNode> wrap) where TChild : class where TNode : class =>
			new ChildAccessor<TNode>(() => { var child = Store.GetFirstChild<TChild>(Value); return child == null ? null : wrap(child); });
	}

	/// <summary>The first child of a type under an item, as a node, or null.</summary>
	public class ChildAccessor<TNode> where TNode : class
	{
		readonly Func<TNode> Find;
		public ChildAccessor(Func<TNode> find) { Find = find; }
		public TNode Item => Find();
	}

	public static class TreeItems
	{
		public class DiskInfo : TreeItem<Info.DiskInfo>
		{
			public DiskInfo(Store store, Info.DiskInfo value) : base(store, value) { }

			public ChildAccessor<TreeItem<Info.Settings.Disk>> DiskSettings => Child<Info.Settings.Disk, TreeItem<Info.Settings.Disk>>(v => new TreeItem<Info.Settings.Disk>(Store, v));
			public ChildAccessor<SmartDiskInfo> SmartDiskInfo => Child<Info.SmartDiskInfo, SmartDiskInfo>(v => new SmartDiskInfo(Store, v));
			public ChildAccessor<TreeItem<Info.Settings.DiskCheckInfo>> DiskCheckInfo => Child<Info.Settings.DiskCheckInfo, TreeItem<Info.Settings.DiskCheckInfo>>(v => new TreeItem<Info.Settings.DiskCheckInfo>(Store, v));
		}

		public class SmartDiskInfo : TreeItem<Info.SmartDiskInfo>
		{
			public SmartDiskInfo(Store store, Info.SmartDiskInfo value) : base(store, value) { }

			public ChildAccessor<TreeItem<Info.SmartMeanings>> SmartMeaning => Child<Info.SmartMeanings, TreeItem<Info.SmartMeanings>>(v => new TreeItem<Info.SmartMeanings>(Store, v));
		}
	}
}
