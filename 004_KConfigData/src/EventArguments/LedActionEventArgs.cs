/*
 * Carries an LED command and LED set, aimed either at a list of LEDs or at one LED given by device
 * and item id; each constructor leaves the other target unset.
 */
using System;
using System.Collections.Generic;
namespace KConfigData.EventArguments {
	public class LedActionEventArgs : EventArgs {
		public List<LedData> LedList { get; set; }
		public LedsCommand LedAction { get; set; }
		public int LedSet { get; set; }

		public int DeviceId { get; set; }
		public int ItemId { get; set; }

		public LedActionEventArgs(List<LedData> ledList, LedsCommand ledAction, int ledSet) {
			LedList = ledList;
			LedAction = ledAction;
			LedSet = ledSet;
		}

		public LedActionEventArgs(int deviceId, int itemId, LedsCommand ledAction, int ledSet) {
			DeviceId = deviceId;
			ItemId = itemId;
			LedAction = ledAction;
			LedSet = ledSet;
		}
	}
}
