using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace Helpers
{
	[GeneratedCode("MyTemplate", "11.0.0.0")]
	internal static class InstanceHolders
	{
		[EditorBrowsable(EditorBrowsableState.Never)]
		[ComVisible(false)]
		internal sealed class ContextInstance<T> where T : new()
		{
			private readonly Microsoft.VisualBasic.MyServices.Internal.ContextValue<T> _Context;

			internal T GetInstance
			{
				[DebuggerHidden]
				get
				{
					T obj = _Context.Value;
					if (obj == null)
					{
						obj = Activator.CreateInstance<T>();
						_Context.Value = obj;
					}
					return obj;
				}
			}

			[DebuggerHidden]
			[EditorBrowsable(EditorBrowsableState.Never)]
			public ContextInstance()
			{
				_Context = new Microsoft.VisualBasic.MyServices.Internal.ContextValue<T>();
			}
		}
	}
}
