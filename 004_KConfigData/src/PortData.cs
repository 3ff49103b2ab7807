/*
 * Describes one port: text and description, digital and pull-up flags, analog thresholds, driver
 * identity and command, and the ports behind it when it is a proxy.
 */
using System.Collections.Generic;
namespace KConfigData {
	public class PortData {
		public string Text { get; set; }
		public string Description { get; set; }

		public object Data { get; set; }

		public bool IsDigital { get; set; }
		public bool IsPullup { get; set; }

		public double LowerThreshold { get; set; }
		public double UpperThreshold { get; set; }

		public string DriverManufacturer { get; set; }
		public string DriverModel { get; set; }
		public string DriverRevision { get; set; }

		public string DriversCommandAction { get; set; }
		public string DriversCommandName { get; set; }
		public string DriversCommandGroup { get; set; }

		/// <summary>
		/// Without a constructor this list is null until assigned; IsProxy is a separate flag and
		/// is not derived from it.
		/// </summary>
		public List<PortData> ProxyPortList { get; set; }
		public bool IsProxy { get; set; }
	}
}
