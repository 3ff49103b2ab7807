/*
 * Holds the choices offered when adding a master device: slave types, three lists of device files,
 * templates, protocol and Ethernet support, plus the device and template panels the user picked.
 */
using System.Collections.Generic;
namespace KConfigData {
	public class NavigatorTreeItemDeviceData {
		public string Title { get; set; }
		public List<DeviceSlaveType> SlaveTypes { get; set; }
		public List<string> DevicesFileList { get; set; }
		public List<string> VirtualDevicesFileList { get; set; }
		public List<string> ProxyDevicesFileList { get; set; }
		public List<DeviceData> TemplateList { get; set; }
		public DeviceProtocol Protocol { get; set; }
		public bool HasEthernet { get; set; }

		public string SelectedDevice { get; set; }
		public List<DeviceXml.Panel> SelectedTemplatePanels { get; set; }

		/// <summary>
		/// Every list starts empty rather than null and HasEthernet starts true; SelectedDevice and
		/// SelectedTemplatePanels stay null until set.
		/// </summary>
		public NavigatorTreeItemDeviceData() {
			Title = "Add Master Device";
			SlaveTypes = new List<DeviceSlaveType>();
			DevicesFileList = new List<string>();
			VirtualDevicesFileList = new List<string>();
			ProxyDevicesFileList = new List<string>();
			TemplateList = new List<DeviceData>();
			HasEthernet = true;
		}
	}
}
