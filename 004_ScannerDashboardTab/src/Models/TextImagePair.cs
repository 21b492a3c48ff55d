/*
 * Holds a mutable text value and an image source of any two types, for display items.
 */
using System.Diagnostics;

namespace Models
{
	[DebuggerDisplay("Text={Text}, ImageSource={ImageSource}")]
	internal sealed class TextImagePair<T0, T1>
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

		private T1 _imageSource;
		public T1 ImageSource
		{
			get
			{
				return _imageSource;
			}
			set
			{
				_imageSource = value;
			}
		}

		public TextImagePair(T0 Text, T1 ImageSource)
		{
			_text = Text;
			_imageSource = ImageSource;
		}

		public override string ToString()
		{
			// Doubled braces print as literal braces, so "Scan" and "play.png" format as "{ Text =
			// Scan, ImageSource = play.png }".
			return string.Format("{{ Text = {0}, ImageSource = {1} }}", _text, _imageSource);
		}
	}
}
