/*
 * Pairs display text with an attached table command object.
 */
namespace KConfigData {
	public class TableCommandData {
		public string Text { get; set; }
		public object Data { get; set; }
	}
}
