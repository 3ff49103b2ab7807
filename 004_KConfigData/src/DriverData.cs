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
        /// <summary>
        /// The item's own number, as a root's TreeRoots value.
        /// </summary>
        public int Index { get; set; }
        /// <summary>
        /// The depth below the top item: 0 for a root, 1 for its children, and so on.
        /// </summary>
        public int Level { get { return Parent == null ? 0 : Parent.Level + 1; } }
        public DriverData PrevNode { get; set; }
        public DriverData NextNode { get; set; }
        public bool IsSelected { get; set; }
        public bool IsFocusRequired { get; set; }
        /// <summary>
        /// True when the item or one below it holds a command.
        /// </summary>
        public bool HasCommandGroup { get; set; }
        public bool HasCommandId { get; set; }
        public bool HasDeviceSpecificCommands { get; set; }
        /// <summary>
        /// The object the item stands for, such as a command or a command group.
        /// </summary>
        public object TreeNodeObject { get; set; }

        /// <summary>
        /// The top item above this one, or this one when it has no parent.
        /// </summary>
        public DriverData GetLastParent()
        {
            return Parent == null ? this : Parent.GetLastParent();
        }

        public DriverData(string name)
        {
            Name = name;
            Children = new List<DriverData>();
        }
    }
}
