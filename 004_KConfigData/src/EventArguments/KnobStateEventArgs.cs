/*
 * Carries a knob state either for a list of knobs or for one knob given by device and item id;
 * each constructor fills only its own properties and leaves the rest at their defaults.
 */
using System;
using System.Collections.Generic;
namespace KConfigData.EventArguments {
	public class KnobStateEventArgs : EventArgs {
		public List<KnobData> KnobList { get; set; }
		public int KnobState { get; set; }
		public int DeviceId { get; set; }
		public int ItemId { get; set; }
		public int StateTotalNumber { get; set; }

		public KnobStateEventArgs(List<KnobData> knobList, int knobState) {
			KnobList = knobList;
			KnobState = knobState;
		}

		public KnobStateEventArgs(int deviceId, int itemId, int stateTotalNumber) {
			DeviceId = deviceId;
			ItemId = itemId;
			StateTotalNumber = stateTotalNumber;
		}
	}
}
