namespace KConfigData.JsonObjects {
	public class ScenarioData {
		public string name { get; set; }
		public object deleted { get; set; }
		public int scenario_id { get; set; }

		/// <summary>
		/// Only null, "0" or any text other than "true" count as not deleted; a boolean true from
		/// JSON reads as "True" and so also counts as not deleted.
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
				else if (deleted.ToString() != "true") {
					isNotDeleted = true;
				}
			}
			catch { }

			return isNotDeleted;
		}
	}
}
