namespace KConfigData.JsonObjects {
	public class ScenarioData {
		public string name { get; set; }
		public object deleted { get; set; }
		public int scenario_id { get; set; }

		/// <summary>
		/// Only null, "0" or any text other than "true" or "1" count as not deleted; a boolean true from
		/// JSON reads as "True" and so counts as deleted.
		/// </summary>
		public bool IsNotDeleted() {
			bool isNotDeleted = false;
			try {
				if (deleted == null) {
					isNotDeleted = true;
				}
				else if (deleted.ToString() == "0") {
					isNotDeleted = true;
				}
				else if (!string.Equals(deleted.ToString(), "true", System.StringComparison.OrdinalIgnoreCase) && deleted.ToString() != "1") {
					isNotDeleted = true;
				}
			}
			catch { }

			return isNotDeleted;
		}
	}
}
