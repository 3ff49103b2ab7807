/*
 * Describes one trigger: its type, schedule kind and group, the port, query and source names it
 * relates to, toggle-state settings and an attached object. GetParentNodeName works out the name
 * of the node the trigger sits under, and Clone makes a copy.
 */
using System.Collections.Generic;
using System.Linq;
namespace KConfigData {
	public class TriggerData {
		public TriggerType Type { get; set; }
		public ScheduleTriggerType ScheduleType { get; set; }
		public TriggerGroup TriggerNodeGroup { get; set; }

		public string Description { get; set; }
		public string PortName { get; set; }
		public string QueryName { get; set; }

		public string MaestroName { get; set; }

		public bool HasActions { get; set; }

		public bool IsShowContentEnabled { get; set; }

		public bool IsPressRelease { get; set; }

		public int ToggleStateNumber { get; set; }

		public int ToggleStateIndex { get; set; }

		public List<int> ToggleStateActionList { get; set; }

		public string ProxyPortName { get; set; }

		public object DataObject { get; set; }

		public string GetParentNodeName() {
			// Example: Description "A - P1 x - [2]", PortName "P1" and QueryName "Q" split into A,
			// P1 x and [2], and the method returns "P1 x - [2] - Q"; if the second part lacks the
			// port name, it falls back to PortName - QueryName, or null if either is blank.
			if (Type == TriggerType.Query && !string.IsNullOrWhiteSpace(Description) && !string.IsNullOrWhiteSpace(PortName)) {
				string[] parts = Description.Split(new string[] { " - " }, System.StringSplitOptions.None);
				if (parts != null && parts.Length > 1 && parts[1].Contains(PortName)) {
					return parts[1] + " - " + ((parts.Length == 3 && parts[2].Contains("[") && parts[2].Contains("]")) ? parts[2] + " - " : string.Empty) + QueryName;
				}
				else {
					return (!string.IsNullOrWhiteSpace(PortName) && !string.IsNullOrWhiteSpace(QueryName)) ? PortName + " - " + QueryName : null;
				}
			}
			else if (Type == TriggerType.MonitorEvents && !string.IsNullOrWhiteSpace(Description) && !string.IsNullOrWhiteSpace(PortName)) {
				// Cuts Description just after the port name: "Dev.P1.Ev" with PortName "P1" finds
				// ".P1" at 3 and returns the first 6 characters, "Dev.P1"; with no match, the
				// whole Description is returned.
				int index = Description.IndexOf("." + PortName);
				if (index >= 0 && (index + PortName.Length) < Description.Length) {
					return Description.Substring(0, index + PortName.Length + 1);
				}
				else {
					return Description;
				}
			}
			else if (Type == TriggerType.ADIO) {
				return PortName;
			}
			return null;
		}

		public TriggerData Clone() {
			// MemberwiseClone shares DataObject and any null or empty toggle list with the
			// original; only a non-empty toggle list is copied into a new list.
			var clone = (TriggerData)MemberwiseClone();

			if (ToggleStateActionList != null && ToggleStateActionList.Count > 0) {
				clone.ToggleStateActionList = ToggleStateActionList.Select(x => x).ToList();
			}

			return clone;
		}
	}
}
