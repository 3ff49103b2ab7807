/*
 * Carries a device and item id, model name, IR flag and button and knob trigger properties;
 * nothing is set until a caller assigns it.
 */
using System;
namespace KConfigData.EventArguments {
	public class DeviceDataEventArgs : EventArgs {
		public int DeviceId { get; set; }
		public string DeviceModelName { get; set; }
		public int ItemId { get; set; }
		public bool IsIR { get; set; }
		public ButtonTriggerProperties ButtonTriggerProperties { get; set; }
		public KnobTriggerProperties KnobTriggerProperties { get; set; }
	}
}
