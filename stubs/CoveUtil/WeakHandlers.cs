// Stand-in for the maker's utility library CoveUtil: the handler list behind its "Weak" events,
// which holds each subscriber weakly, so a subscription alone keeps no listener alive.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace CoveUtil
{
	public sealed class WeakHandlers<TArgs>
	{
		readonly List<(WeakReference Target, MethodInfo Method, Delegate Static)> Handlers = new List<(WeakReference, MethodInfo, Delegate)>();

		public void Add(Delegate handler)
		{
			if (handler == null) return;
			lock (Handlers)
				Handlers.Add(handler.Target == null ? (null, null, handler) : (new WeakReference(handler.Target), handler.Method, null));
		}

		public void Remove(Delegate handler)
		{
			if (handler == null) return;
			lock (Handlers)
				Handlers.RemoveAll(h => h.Static != null ? h.Static.Equals(handler) : h.Target.Target == handler.Target && h.Method == handler.Method);
		}

		/// <summary>Calls every live subscriber with (sender, args) and drops the collected ones.</summary>
		public void Raise(object sender, TArgs args)
		{
			List<(object Target, MethodInfo Method, Delegate Static)> live;
			lock (Handlers)
			{
				Handlers.RemoveAll(h => h.Static == null && !h.Target.IsAlive);
				live = Handlers.Select(h => (h.Target?.Target, h.Method, h.Static)).ToList();
			}
			foreach (var h in live)
			{
				if (h.Static != null) h.Static.DynamicInvoke(sender, args);
				else if (h.Target != null) h.Method.Invoke(h.Target, new[] { sender, args });
			}
		}
	}
}
