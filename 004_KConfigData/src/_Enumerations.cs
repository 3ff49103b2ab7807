using System.ComponentModel;

namespace KConfigData
{
    /// <summary>
    /// Shared by analog and digital inputs; each comment states which input kind the mode applies
    /// to.
    /// </summary>
    public enum ADIOMode
    {
        /// <summary>
        /// If adio is Analog, value is lower than.
        /// If adio is Digital, level is low.
        /// </summary>
        [Description("Value is Lower than:")] Lower_Than,
        /// <summary>
        /// If adio is Analog, value is higher than.
        /// If adio is Digital, level is high.
        /// </summary>
        [Description("Value is Higher than:")] Higher_Than,
        /// <summary>
        /// If adio is Analog, value is between.
        /// </summary>
        [Description("Value is between:")] Between_Levels,
        /// <summary>
        /// If adio is Digital, level is moved from low to high
        /// </summary>
        [Description("Level Moved from Low to High")] Low_To_High,
        /// <summary>
        /// If adio is Digital, level is moved from high to low
        /// </summary>
        [Description("Level Moved from High to Low")] High_To_Low,
        /// <summary>
        /// If adio is Digital, level is low for "x" time
        /// </summary>
        [Description("Level Is Low for:")] Low_For_Time,
        /// <summary>
        /// If adio is Digital, level is high for "x" time
        /// </summary>
        [Description("Level Is High for:")] High_For_Time,
        /// <summary>
        /// Has no Description, unlike the other modes.
        /// </summary>
        Unknown
    }

    public enum ButtonIgnoreAction
    {
        NoChange = 0,
        Disable = 1,
        Enable = 2
    }

    public enum ButtonLightAction
    {
        /// <summary>
        /// NoChange is -1 so the light states start at 0.
        /// </summary>
        NoChange = -1,
        On_ = 0,
        Off = 1,
        SlowBlink = 2,
        FastBlink = 3
    }

    public enum ButtonTriggerType
    {
        Toggle,
        Hold,
        IRIn,
        States,
        PressRelease
    }

    public enum CommandSyntaxState
    {
        Empty,
        Error,
        Valid,
        SYNTAX_NONE = Empty,
        SYNTAX_ERROR = Error,
        SYNTAX_OK = Valid,
        Invalid = Error,
        CLEARED = Empty,
        FORMAT_ERROR = Error,
        SUCCESS_FORMAT = Valid
    }

    /// <summary>
    /// An enumeration of types of operations perfromed in the command tree view.
    /// </summary>
    public enum CommandTreeActionType
    {
        Checking,
        Adding,
        Deleting,
        Editing,
        Up,
        Down,
        None,
        Add = Adding,
        Delete = Deleting,
        Rename = Editing
    }

    /// <summary>
    /// Bit flags: dates in bits 1 and 2, 12h and 24h time in bits 4 and 8; combinations are sums,
    /// as DDMMYY_T12H = 1 + 4 = 5.
    /// </summary>
    public enum DateTimeFormat
    {
        None = 0,
        DDMMYY = 1,
        MMDDYY = 2,
        T12H = 4,
        DDMMYY_T12H = 5,
        MMDDYY_T12H = 6,
        T24H = 8,
        DDMMYY_T24H = 9,
        MMDDYY_T24H = 10
    }

    public enum DeviceProtocol
    {
        /// <summary>
        /// Explicit values; Unknown follows the two real protocols rather than being 0.
        /// </summary>
        KScript = 0,
        KMacro = 1,
        Unknown = 2
    }

    /// <summary>
    /// An enumeration describing the RGB function for each control module.
    /// </summary>
    public enum DeviceRGBType
    {
        Unknown = 0,
        /// <summary>
        /// 7 Buttons for control module, 3 RGB + Power LEDs.  No LIGHT or ON_OFF.
        /// TouchPanels that are color LCD (clear, blink, color all supported)
        /// Use each color setting...
        /// </summary>
        FullRGB = 1,   

        /// <summary>
        /// 6 Buttons for control module, 1 Red Power LED.  No LIGHT or ON_OFF.
        /// TouchPanels that do NOT have color, but are monochrome (B/W) LCD(ON/OFF, NO BLINK)
        /// For backward capability use the primary color for all non-clear settings.
        /// </summary>
        NoLight = 2,    

        /// <summary>
        /// Buttons for control module - cannot turn Red Power LED off.  LIGHT implemented on some modules to turn off power LED.  No devices use this.
        /// No addition support necessary LIGHT command could still turn off power LEDs and it would work.
        /// </summary>
        NoColor = 3,    

        /// <summary>
        /// Vega Keypad
        /// Some TouchPanels that have one LED per button (Primary turns ON)
        /// </summary>
        FiveColors = 4, 


        /// <summary>
        /// Such as TP1020.
        /// </summary>
        NoColorNoBlink = 5     
    }

    /// <summary>
    /// An enumeration of the various types of devices used in K-Control that are able to assign slave device.
    /// </summary>
    public enum DeviceSlaveType
    {
        Unknown = 0,
        /// <summary>
        /// Devices to appear in the list when adding or changing a slave Control Module.
        /// </summary>
        SlaveOnly = 1,
        ControlOnly = 2,
        /// <summary>
        /// Devices to appear in the list of slave Control Modules when configuring a Master Control Module.
        /// </summary>
        SlaveAndControl = 3,
        /// <summary>
        /// Vega: This will allow the Master and Client Controllers to appear to be connected to eachother.  
        /// This gathers events from the Client Controller and allows the Master Controller to be slave control.
        /// </summary>
        ControlOnlyNoSlave = 4,
        IRInSlave = 5,
        VirtualDevice = 6,
        /// <summary>
        /// Used in K-Control to avoid panelbrodcastoption in VUI.
        /// </summary>
        NoKNETFuncSlaveOnly = 7,
        IOProxy = 8,
        VirtualControl = 9,
        Maestro = 10
    }

    /// <summary>
    /// An enumeration o the levels of a device cascade.
    /// </summary>
    public enum DriverLevels
    {
        LEVEL_ROOT = 0,
        LEVEL_VENDOR = 1,
        LEVEL_DEVICE = 2,
        LEVEL_REVISION = 3,
        LEVEL_COMMAND = 4,
        DriversRoot = LEVEL_ROOT,
        VENDOR = LEVEL_VENDOR,
        DEVICE = LEVEL_DEVICE,
        REVISION = LEVEL_REVISION,
        COMMAND = LEVEL_COMMAND,
        REVISION_LEVEL = LEVEL_REVISION
    }

    public enum EthernetProtocol
    {
        /// <summary>
        /// UDP and TCP continue from -1, so they are 0 and 1.
        /// </summary>
        Undefined = -1,
        UDP,
        TCP
    }

    public enum LabelActionType
    {
        Text,
        DateTime,
        Blank,
        NoChange
    }

    public enum LedsCommand
    {
        /// <summary>
        /// NoChange is -1 so the real commands start at 0.
        /// </summary>
        NoChange = -1,
        Up = 0,
        Down = 1,
        Value = 2,
        AllOff = 3
    }

    public enum PanelLockState
    {
        None = 0,
        Unlock = 1,
        Lock = 2
    }

    public enum PortType
    {
        Unknown = 0,
        IR = 1,
        RS232 = 2,
        RS485 = 3,
        Relay = 4,
        Ethernet = 5,
        ADIO = 6,
        WOL = 7
    }

    public enum PowerAmpCommand
    {
        /// <summary>
        /// Description holds the text shown for each command; None has no text.
        /// </summary>
        [Description("Volume Set")] VolumeSet = 0,
        [Description("Volume Up")] VolumeUp = 1,
        [Description("Volume Down")] VolumeDown = 2,
        [Description("Mute")] Mute = 3,
        None = 4
    }

    public enum ProjectTreeNodeType
    {
        Root,
        MasterController,
        ControlModule,
        Projector,
        Display,
        DvdPlayer,
        Switcher,
        Scaler,
        Matrix,
        MediaPlayer,
        BdPlayer,
        DocCamera,
        AudioAmplifier,
        AvReceiver,
        Empty,
        General,
        None
    }

    public enum ResponseMatchOption
    {
        /// <summary>
        /// Member names double as the shown text through Description.
        /// </summary>
        [Description("Equals")] Equals,
        [Description("Contains")] Contains
    }

    public enum ScheduleTriggerType
    {
        Basic = 0,
        AllOn = 1,
        AllOff = 2
    }

    public enum ScriptActionType
    {
        /// <summary>
        /// Action type to send a port command in Custom Events dropdown.
        /// </summary>
        [Description("Port Command")] PortCommand = 0,
        /// <summary>
        /// Description text differs from several member names, such as RelayCommand shown as "Port
        /// Switch" and ActionGroup as "Sub Routines".
        /// </summary>
        [Description("Port Switch")] RelayCommand = 1,
        [Description("Panels Status")] PanelsStatus = 2,
        [Description("Switcher Command")] SwitcherCommand = 3,
        [Description("Power Amplifier")] PowerAmpCommand = 4,
        [Description("Timer Start/Stop")] Timer = 5,
        [Description("Delay")] Delay = 6,
        [Description("Query Start/Stop")] Query = 7,
        [Description("Sub Routines")] ActionGroup = 8,
        [Description("Site Control Message")] SitCtrlMsg = 9,
        [Description("WOL")] Wol = 10,
        [Description("Scenario")] Scenario = 11
    }

    public enum SerialParities
    {
        None,
        Odd,
        Even
    }

    public enum TableMode
    {
        Up = 0,
        Down = 1,
        Set = 2
    }

    public enum TreeRoots
    {
        Serial = 0,
        IR = 1,
        Serial_Replies = 2,
        Tables = 3,
        /// <summary>
        /// Values are explicit and fixed, 0 to 4.
        /// </summary>
        Queries=4
    }

    public enum TriggerActionType
    {
        Adding,
        Deleting,
        Clearing,
        Up,
        Down,
        Copying,   
        Pasting,
        Editing,
        None
    }

    public enum TriggerGroup
    {
        /// <summary>
        /// Description holds the group caption; Maestro is shown simply as "Events".
        /// </summary>
        [Description("Custom Events")] Custom,
        [Description("Keypad Events")]Keypad,
        [Description("Monitor Events")] Monitor,
        [Description("Sub Monitor Events")] SubMonitor,
        [Description("GPI/O Events")] Gpio,
        [Description("Sub GPI/O Events")] SubGpio,
        [Description("Timer Events")] Timer,
        [Description("Query Events")] Query,
        [Description("Sub Query Events")] SubQuery,
        [Description("Sub Routines")] ActionGroup,
        [Description("Events")] Maestro
    }

    public enum TriggerType
    {
        Basic,
        Startup,
        Inactivity,
        Schedule,
        Button,
        Knob,
        /// <summary>
        /// Used for PortTriggers, SubMonitors, and actually anything triggered by an event off of some device in the project.
        /// </summary>
        MonitorEvents,
        Timer,
        ADIO,
        Query,
        ActionGroup,
        Maestro
    }

    public enum WolPort
    {
        /// <summary>
        /// The value is the list position, not the port number: Port7 is 0 and Port9 is 1.
        /// </summary>
        [Description("PORT 7")] Port7 = 0,
        [Description("PORT 9")] Port9 = 1
    }
}
