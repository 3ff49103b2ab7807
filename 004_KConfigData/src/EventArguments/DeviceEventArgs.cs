/*
 * Carries a device and item id, a label, a parent id and a turn-up flag.
 */
using System;
namespace KConfigData.EventArguments {
	public class DeviceEventArgs : EventArgs {
		public int DeviceId { get; set; }
		public int ItemId { get; set; }
		public string Label { get; set; }
		public bool IsTurnUp { get; set; }
		public int ParentId { get; set; }
	}
}
