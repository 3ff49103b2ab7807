/*
 * Carries a point as two doubles, X and Y.
 */
using System;
namespace KConfigData.EventArguments {
	public class PointEventArgs : EventArgs {
		public double X { get; set; }
		public double Y { get; set; }

		public PointEventArgs(double x, double y) {
			X = x;
			Y = y;
		}
	}
}
