/*
 * Carries a port description, driver index, pull-up flag and main display flag.
 */
using System;
namespace KConfigData.EventArguments {
	public class PortEventArgs : EventArgs {
		public string Description { get; set; }
		public int DriverIndex { get; set; }
		public bool IsPullupChecked { get; set; }
		public bool IsSetMainDisplay { get; set; }
	}
}
