/*
 * Carries a colour as separate alpha, red, green and blue bytes, a light action and a colour
 * index, to apply to a whole list of buttons; the constructor sets every property from its
 * arguments unchanged.
 */
using System;
using System.Collections.Generic;
namespace KConfigData.EventArguments {
	public class ButtonColorActionEventArgs : EventArgs {
		public List<ButtonData> ButtonList { get; set; }
		public byte ColorA { get; set; }
		public byte ColorR { get; set; }
		public byte ColorG { get; set; }
		public byte ColorB { get; set; }
		public ButtonLightAction LightAction { get; set; }
		public int ColorIndex { get; set; }

		/// <summary>
		/// Nothing here checks ColorIndex or the list, so a null list or any index passes through
		/// as given.
		/// </summary>
		public ButtonColorActionEventArgs(List<ButtonData> buttonList, byte colorA, byte colorR, byte colorG, byte colorB, ButtonLightAction lightAction, int colorIndex) {
			ButtonList = buttonList;
			ColorA = colorA;
			ColorR = colorR;
			ColorG = colorG;
			ColorB = colorB;
			LightAction = lightAction;
			ColorIndex = colorIndex;
		}
	}
}
