/*
 * Wraps a single mutable value of any type as Text, and formats it as "{ Text = value }" with
 * literal braces.
 */
using System.Diagnostics;

namespace Models
{
	[DebuggerDisplay("Text={Text}")]
	internal sealed class TextItem<T0>
	{
		private T0 _text;
		public T0 Text
		{
			get
			{
				return _text;
			}
			set
			{
				_text = value;
			}
		}

		public TextItem(T0 Text)
		{
			_text = Text;
		}

		public override string ToString()
		{
			return string.Format("{{ Text = {0} }}", _text);
		}
	}
}
