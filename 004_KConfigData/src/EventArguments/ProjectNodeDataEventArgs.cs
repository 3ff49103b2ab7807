/*
 * Carries a selected project node and a set-same-as id.
 */
using System;
namespace KConfigData.EventArguments {
	public class ProjectNodeDataEventArgs : EventArgs {
		public ProjectNodeData SelectedProjectNodeData { get; set; }
		public int SetSameAsId { get; set; }
	}
}
