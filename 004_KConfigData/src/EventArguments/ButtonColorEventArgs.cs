/*
 * Carries one button's colour change, addressed by device and item id rather than by a list, with
 * alpha, red, green and blue bytes and the light action to apply.
 */
using System;
namespace KConfigData.EventArguments {
	public class ButtonColorEventArgs : EventArgs {
		public int DeviceId { get; set; }
		public int ItemId { get; set; }
		public byte ColA { get; set; }
		public byte ColR { get; set; }
		public byte ColG { get; set; }
		public byte ColB { get; set; }
		public ButtonLightAction LightAction { get; set; }

		public ButtonColorEventArgs(int deviceId, int itemId, byte colA, byte colR, byte colG, byte colB, ButtonLightAction lightAction) {
			DeviceId = deviceId;
			ItemId = itemId;
			ColA = colA;
			ColR = colR;
			ColG = colG;
			ColB = colB;
			LightAction = lightAction;
		}
	}
}
