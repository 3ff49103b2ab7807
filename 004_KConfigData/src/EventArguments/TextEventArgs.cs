/*
 * Carries one string, which may be null.
 */
using System;
namespace KConfigData.EventArguments {
	public class TextEventArgs : EventArgs {
		public string Text { get; set; }

		public TextEventArgs(string text) {
			Text = text;
		}
	}
}
