/*
 * Pairs a query's display text and name with an attached object.
 */
namespace KConfigData {
	public class QueryData {
		public string Text { get; set; }
		public string QueryName { get; set; }

		public object Data { get; set; }
	}
}
