/*
 * Carries one double value.
 */
using System;
namespace KConfigData.EventArguments {
	public class NumericEventArgs : EventArgs {
		public double Value { get; set; }

		public NumericEventArgs(double value) {
			Value = value;
		}
	}
}
