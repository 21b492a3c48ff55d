/*
 * Shows an error box: the caller's message, a blank line, then the exception's message.
 */
using System;
using System.Windows;

namespace ScannerDashboardTab.UI.Dialogs
{
	public static class StandardDialogs
	{
		public static void ShowError(string Message, Exception Ex)
		{
			MessageBox.Show(Message + "\r\n\r\n" + Ex.Message, "Scanner", MessageBoxButton.OK, MessageBoxImage.Error);
		}
	}
}
