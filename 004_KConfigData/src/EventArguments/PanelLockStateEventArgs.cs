/*
 * Carries a panel lock state for either a list of ids or a single device id; the constructor not
 * used leaves its target null or zero.
 */
using System;
using System.Collections.Generic;
namespace KConfigData.EventArguments {
	public class PanelLockStateEventArgs : EventArgs {
		public List<int> IdList { get; set; }
		public PanelLockState LockState { get; set; }
		public int DeviceId { get; set; }

		public PanelLockStateEventArgs(List<int> idList, PanelLockState lockState) {
			IdList = idList;
			LockState = lockState;
		}

		public PanelLockStateEventArgs(int deviceId, PanelLockState lockState) {
			DeviceId = deviceId;
			LockState = lockState;
		}
	}
}
