/*
 * Pairs a text with a checked flag, both set by the constructor.
 */
namespace KConfigData {
	public class StringBoolPairData {
		public string Text { get; set; }
		public bool IsChecked { get; set; }

		public StringBoolPairData(string text, bool isChecked) {
			Text = text;
			IsChecked = isChecked;
		}
	}
}
