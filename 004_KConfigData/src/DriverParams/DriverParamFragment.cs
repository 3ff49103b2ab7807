/*
 * Holds one piece of driver parameter text and its fragment type; the constructor leaves Param
 * unset, so it may be null.
 */
namespace KConfigData.DriverParams {
	public class DriverParamFragment {
		public DriverParamFragmentType ParamFragmentType { get; set; }
		public string Content { get; set; }
		public DriverParam Param { get; set; } // nullable

		public DriverParamFragment(string content, DriverParamFragmentType type) {
			Content = content;
			ParamFragmentType = type;
		}
	}
}
