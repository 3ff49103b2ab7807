/*
 * Carries one boolean; the parameterless constructor leaves it false.
 */
using System;
namespace KConfigData.EventArguments {
	public class BooleanEventArgs : EventArgs {
		public bool Value { get; set; }

		public BooleanEventArgs() { }

		public BooleanEventArgs(bool value) {
			Value = value;
		}
	}
}
