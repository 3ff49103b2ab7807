/*
 * Carries two ActionData values, a main one and a second one.
 */
using System;
namespace KConfigData.EventArguments {
	public class ActionDataEventArgs : EventArgs {
		public ActionData Data { get; set; }
		public ActionData SecondData { get; set; }
	}
}
