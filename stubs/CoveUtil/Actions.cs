// Stand-in for the maker's utility library CoveUtil: Actions.DelayedAction and ReportingAction.
using System;
using System.Diagnostics;
using System.Threading;

namespace CoveUtil.Actions
{
	/// <summary>
	/// Runs a callback once, Delay ms after the last CallSoon, and never later than MaxDelay ms after
	/// the first call still waiting; calls made meanwhile merge into that one run (the last action given wins).
	/// </summary>
	public class DelayedAction
	{
		readonly int Delay;
		readonly int MaxDelay;
		readonly object Lock = new object();
		readonly Timer Timer;
		Action Pending;
		DateTime FirstCallAt;

		public DelayedAction(int delay, int maxDelay)
		{
			Delay = delay;
			MaxDelay = maxDelay;
			Timer = new Timer(_ => Fire());
		}

		public void CallSoon(Action action)
		{
			lock (Lock)
			{
				if (Pending == null) FirstCallAt = DateTime.UtcNow;
				Pending = action;
				var untilMax = FirstCallAt.AddMilliseconds(MaxDelay) - DateTime.UtcNow;
				Timer.Change((long)Math.Max(0, Math.Min(Delay, untilMax.TotalMilliseconds)), Timeout.Infinite);
			}
		}

		void Fire()
		{
			Action action;
			lock (Lock)
			{
				action = Pending;
				Pending = null;
			}
			action?.Invoke();
		}
	}
}

namespace CoveUtil
{
	/// <summary>Runs an action and reports its exception to the trace log instead of throwing, unless told to rethrow.</summary>
	public class ReportingAction
	{
		readonly bool Rethrow;
		readonly bool WithStackTrace;
		readonly string DefaultContext;

		public ReportingAction(bool rethrow, bool withStackTrace, string defaultContext)
		{
			Rethrow = rethrow;
			WithStackTrace = withStackTrace;
			DefaultContext = defaultContext;
		}

		public void Run(Action action, string context)
		{
			try
			{
				action();
			}
			catch (Exception ex)
			{
				Trace.TraceError("{0}: {1}", context ?? DefaultContext ?? "Action failed", WithStackTrace ? ex.ToString() : ex.Message);
				if (Rethrow) throw;
			}
		}
	}
}
