/*
 * Carries a label action with its text and date-time setting, aimed either at a list of labels or
 * at one label given by device and item id; each constructor leaves the other target unset.
 */
using System;
using System.Collections.Generic;
namespace KConfigData.EventArguments {
	public class LabelActionEventArgs : EventArgs {
		public List<LabelData> LabelList { get; set; }
		public LabelActionType ActionType { get; set; }
		public string Text { get; set; }
		public int DateTimeSettings { get; set; }

		public int DeviceId { get; set; }
		public int ItemId { get; set; }

		public LabelActionEventArgs(List<LabelData> labelList, LabelActionType actionType, string text, int dateTimeSettings) {
			LabelList = labelList;
			ActionType = actionType;
			Text = text;
			DateTimeSettings = dateTimeSettings;
		}

		/// <summary>
		/// The argument order differs from the list constructor: here the text comes before the
		/// action type.
		/// </summary>
		public LabelActionEventArgs(int deviceId, int itemId, string text, LabelActionType actionType, int dateTimeSettings) {
			DeviceId = deviceId;
			ItemId = itemId;
			ActionType = actionType;
			Text = text;
			DateTimeSettings = dateTimeSettings;
		}
	}
}
