/*
 * Shows a tray balloon through the application's tray icon, and adds string helpers that turn text
 * into a Version, giving null for blank or unparsable input.
 */
using System;

namespace RallaVik.DMF.LocalService
{
	public static class ToastNotification
	{
		public static void Show(string title, string message)
		{
			var notifyIcon = LocalServiceApplication.Current.TrayApp.NotifyIcon;
			notifyIcon.ShowBalloonTip(15000, title, message, System.Windows.Forms.ToolTipIcon.Info);
		}
	}

	internal static class StringExtensions
	{
		internal static Version AsVersion(this string str)
		{
			// ReSharper disable once InvertIf
			if (string.IsNullOrWhiteSpace(str))
			{
				return null;
			}

			return Version.TryParse(str, out var result) ? result : null;
		}

		internal static bool IsVersion(this string str)
		{
			// True exactly when AsVersion parses the string.
			return str.AsVersion() != null;
		}
	}
}
