/*
 * Holds one node of the project tree, with its parent and children, and the values a view needs to
 * show or edit it: which operations the node allows, port name, driver and proxy settings,
 * pull-up, threshold and display flags, the power amplifier choice and the control modules. The
 * class only stores values; nothing here keeps Parent and Children consistent with each other.
 */
using System.Collections.Generic;
namespace KConfigData {
	public class ProjectNodeData {
		public int Index { get; set; }
		public string Text { get; set; }
		public string ToolTip { get; set; }
		public ProjectTreeNodeType NodeType { get; set; }

		public ProjectNodeData Parent { get; set; }
		public List<ProjectNodeData> Children { get; set; }

		public List<MutableKeyValuePair<string, bool>> SetSameAsList { get; set; }

		public bool IsMasterPorts { get; set; }
		public bool CanAddAuxiliary { get; set; }
		public bool CanSetKnetID { get; set; }
		public bool CanEditDeviceView { get; set; }
		public bool CanSetSameAs { get; set; }
		public bool CanExportDeviceXml { get; set; }
		public bool CanConfigureSwitchButtons { get; set; }
		public bool CanSetAutomaticBehaviour { get; set; }
		public bool CanUpgradeFirmware { get; set; }
		public bool CanBeSavedAsTemplate { get; set; }

		public string PortName { get; set; }
		public string PortDescription { get; set; }

		public string PortDriver { get; set; }
		public string PortProxy { get; set; }
		public bool IsProxyMultiselection { get; set; }

		public List<string> ProxyPortList { get; set; }

		public bool CanChoosePortDriver { get; set; }
		public List<string> PortAdioDriverList { get; set; }
		public int PortAdioDriverIndex { get; set; }

		public bool IsPullupEnabled { get; set; }
		public bool IsPullupChecked { get; set; }

		public string PortProperties { get; set; }

		public bool HasThreshold { get; set; }
		public bool IsThresholdEnabled { get; set; }

		public bool IsInput { get; set; }
		public bool IsMainDisplay { get; set; }
		public bool CanSetMainDisplay { get; set; }

		public object PortObject { get; set; }

		public List<string> PowerAmpList { get; set; }
		public int PowerAmpIndex { get; set; }

		public List<ControlModuleData> ControlModuleDataList { get; set; }
		public ControlModuleData SelectedControlModule { get; set; }

		public bool IsIOProxy { get; set; }

		public PortType PortType { get; set; }
		public bool IsEnabled { get; set; }

		/// <summary>
		/// Children and ControlModuleDataList start empty so items can be added at once, while
		/// SetSameAsList and ProxyPortList are not created and stay null until assigned.
		/// </summary>
		public ProjectNodeData() {
			Children = new List<ProjectNodeData>();
			PortAdioDriverList = new List<string> { "Analog Input", "Digital Input", "Digital Output" };
			// An index of -1 means no entry of the list above is chosen; index 1 would pick
			// "Digital Input".
			PortAdioDriverIndex = -1;
			PowerAmpList = new List<string> { "Analog Volume", "Digital Volume" };
			// The two power amp choices use the same -1 rule for no selection.
			PowerAmpIndex = -1;
			ControlModuleDataList = new List<ControlModuleData>();
			SelectedControlModule = null;
			// Nodes start enabled, while every other boolean keeps its default of false.
			IsEnabled = true;
		}
	}
}
