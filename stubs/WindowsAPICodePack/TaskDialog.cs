// Stand-in for the Windows API Code Pack's task dialog (Microsoft.WindowsAPICodePack.Dialogs.TaskDialog
// and its buttons): shown as a plain WPF window with the instruction, the text (with its
// <a href="..."> links when enabled), one button per control and the standard Cancel button.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace Microsoft.WindowsAPICodePack.Dialogs
{
	public enum TaskDialogStandardIcon { None, Information }

	[Flags]
	public enum TaskDialogStandardButtons { None = 0, Cancel = 8 }

	public enum TaskDialogResult { None, Cancel, CustomButtonClicked }

	public class TaskDialogHyperlinkClickedEventArgs : EventArgs
	{
		public TaskDialogHyperlinkClickedEventArgs(string linkText) { LinkText = linkText; }
		public string LinkText { get; }
	}

	public class TaskDialogButton
	{
		public TaskDialogButton(string name, string text)
		{
			Name = name;
			Text = text;
		}

		public string Name { get; }
		public string Text { get; }
		public bool Default { get; set; }
		public event EventHandler Click;

		internal void RaiseClick(object dialog) => Click?.Invoke(dialog, EventArgs.Empty);
	}

	public class TaskDialogCommandLink : TaskDialogButton
	{
		public TaskDialogCommandLink(string name, string text, string instruction) : base(name, text) { Instruction = instruction; }
		public string Instruction { get; }
	}

	public class TaskDialog
	{
		Window Window;
		TaskDialogResult Result;

		/// <summary>
		/// Always true in this stub; the library checks that the system can show native task
		/// dialogs.
		/// </summary>
		public static bool IsPlatformSupported => true;

		/// <summary>
		/// This stub never shows the icon, unlike the library's native dialog.
		/// </summary>
		public TaskDialogStandardIcon Icon { get; set; }
		public string Caption { get; set; }
		public string InstructionText { get; set; }
		public string Text { get; set; }
		public bool Cancelable { get; set; }
		public TaskDialogStandardButtons StandardButtons { get; set; }
		public bool HyperlinksEnabled { get; set; }
		public List<TaskDialogButton> Controls { get; } = new List<TaskDialogButton>();
		public event EventHandler<TaskDialogHyperlinkClickedEventArgs> HyperlinkClick;

		public TaskDialogResult Show()
		{
			var panel = new StackPanel { Margin = new Thickness(12) };
			panel.Children.Add(new TextBlock { Text = InstructionText, FontWeight = FontWeights.Bold, Margin = new Thickness(0, 0, 0, 8) });
			var text = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 8) };
			var rest = Text ?? "";
			foreach (var link in HyperlinksEnabled ? Regex.Matches(rest, "<a href=\"([^\"]*)\">(.*?)</a>").Cast<Match>() : Enumerable.Empty<Match>())
			{
				var hyperlink = new Hyperlink(new Run(link.Groups[2].Value));
				var target = link.Groups[1].Value;
				hyperlink.Click += (s, e) => HyperlinkClick?.Invoke(this, new TaskDialogHyperlinkClickedEventArgs(target));
				text.Inlines.Add(rest.Substring(0, rest.IndexOf(link.Value, StringComparison.Ordinal)));
				text.Inlines.Add(hyperlink);
				rest = rest.Substring(rest.IndexOf(link.Value, StringComparison.Ordinal) + link.Length);
			}
			text.Inlines.Add(rest);
			panel.Children.Add(text);
			foreach (var control in Controls)
			{
				// Ampersands are removed from the button text and no access key is set, whereas
				// the library's native dialog turns & into an access key.
				var button = new Button { Name = control.Name, IsDefault = control.Default, Margin = new Thickness(0, 4, 0, 0), HorizontalContentAlignment = HorizontalAlignment.Left,
					Content = (control as TaskDialogCommandLink)?.Instruction is string instruction ? control.Text.Replace("&", "") + "\n" + instruction : control.Text.Replace("&", "") };
				button.Click += (s, e) =>
				{
					Result = TaskDialogResult.CustomButtonClicked;
					control.RaiseClick(this);
					Window?.Close();
				};
				panel.Children.Add(button);
			}
			if (StandardButtons.HasFlag(TaskDialogStandardButtons.Cancel))
			{
				var cancel = new Button { Content = "Cancel", IsCancel = true, Margin = new Thickness(0, 8, 0, 0), HorizontalAlignment = HorizontalAlignment.Right, MinWidth = 75 };
				panel.Children.Add(cancel);
			}
			Result = TaskDialogResult.Cancel;
			ClosedByCode = false;
			Window = new Window { Title = Caption, Content = panel, SizeToContent = SizeToContent.WidthAndHeight, MaxWidth = 520, ResizeMode = ResizeMode.NoResize, WindowStartupLocation = WindowStartupLocation.CenterScreen };
			// Not cancelable: only a button (or Close) ends the dialog.
			Window.Closing += (s, e) => e.Cancel = !Cancelable && Result == TaskDialogResult.Cancel && !ClosedByCode;
			Window.ShowDialog();
			Window = null;
			return Result;
		}

		bool ClosedByCode;

		/// <summary>Closes the dialog; Show then returns Cancel.</summary>
		public void Close()
		{
			Result = TaskDialogResult.Cancel;
			ClosedByCode = true;
			Window?.Close();
		}
	}
}
