/*
 * Carries a selected trigger with the ones before and after it, an action type and an untyped
 * action object.
 */
using System;
namespace KConfigData.EventArguments {
	public class TriggerActionEventArgs : EventArgs {
		public TriggerData SelectedTriggerData { get; set; }
		public TriggerData PrevTriggerData { get; set; }
		public TriggerData NextTriggerData { get; set; }
		public TriggerActionType ActionType { get; set; }
		public object ActionObject { get; set; }
	}
}
