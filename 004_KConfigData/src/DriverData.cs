using System.Collections.Generic;

namespace KConfigData
{
    /// <summary>
    /// One item of the drivers tree (root, vendor, device, revision or command), linked to its
    /// parent and children.
    /// </summary>
    public class DriverData
    {
        public string Name { get; set; }
        public DriverLevels DriverLevel { get; set; }
        public DriverData Parent { get; set; }
        public List<DriverData> Children { get; set; }
        public bool IsExpanded { get; set; }
        /// <summary>
        /// True when the local catalogue already holds this item.
        /// </summary>
        public bool IsExisting { get; set; }

        public DriverData(string name)
        {
            Name = name;
            Children = new List<DriverData>();
        }
    }
}
