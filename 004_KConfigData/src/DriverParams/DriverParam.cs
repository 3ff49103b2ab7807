/*
 * Describes one named driver parameter whose allowed values are either a list of user and device
 * value pairs or a numeric interval, chosen by ParamType. IsValid and GetMinValue look only at the
 * branch that ParamType selects, so a filled list is ignored when the type is PossibleInterval,
 * and the reverse. Copy builds a separate instance by copying each nested value and the interval.
 * The static GetCommandParams pulls parameter names out of a command string that marks each one as
 * [prm:name].
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace KConfigData.DriverParams
{
    public class DriverParam
    {
        /// <summary>
        /// Markers around a parameter name inside a command string; DriverParamSet splits on these
        /// same constants.
        /// </summary>
        public const string PARAM_BEGIN = "[prm:";
        public const string PARAM_END = "]";

        #region Properties

        public string Name { get; set; }
        public DriverParamType ParamType { get; set; }
        public List<ParamPossibleValue> PossibleValueList { get; set; }
        public ParamPossibleInterval PossibleInterval { get; set; }
        public bool IsValid
        {
            get
            {
                return (ParamType == DriverParamType.PossibleInterval && PossibleInterval != null && PossibleInterval.IsValid) ||
                       (ParamType == DriverParamType.PossibleValues && PossibleValueList != null && PossibleValueList.Count > 0 && PossibleValueList.Any(x => x.IsValid));
            }
        }

        #endregion // Properties

        public DriverParam()
        {
            PossibleValueList = new List<ParamPossibleValue>();
            // Both branches start non-null, and the new interval's StepVal is 1.
            PossibleInterval = new ParamPossibleInterval();
        }

        #region Public Methods

        public DriverParam Copy()
        {
            DriverParam toRet = new DriverParam();
            toRet.Name = this.Name;
            toRet.ParamType = this.ParamType;
            // A null or empty source list becomes a fresh empty list, so the copy never holds a
            // null list, while a null interval stays null.
            toRet.PossibleValueList = (PossibleValueList != null && PossibleValueList.Count > 0)
                ? PossibleValueList.Select(x => x.Copy()).ToList()
                : new List<ParamPossibleValue>();
            toRet.PossibleInterval = PossibleInterval != null ? PossibleInterval.Copy() : null;

            return toRet;
        }

        public string GetMinValue()
        {
            string value = string.Empty;
            try
            {
                if (ParamType == DriverParamType.PossibleValues && PossibleValueList != null && PossibleValueList.Count > 0 && PossibleValueList.Any(x => x.IsValid))
                {
                    // For a value list, the minimum is the device value of the first valid entry
                    // in list order, not a numeric minimum; if no branch qualifies, or anything
                    // throws, the empty string is returned.
                    value = PossibleValueList.FirstOrDefault(x => x.IsValid).DeviceValue;
                }
                else if (ParamType == DriverParamType.PossibleInterval && PossibleInterval != null && PossibleInterval.IsValid)
                {
                    value = PossibleInterval.MinVal.ToString();
                }
            }
            catch (Exception) { }

            return value;
        }

        #endregion // Public Methods

        #region Public Static Methods

        public static List<string> GetCommandParams(string commandSyntax)
        {
            List<string> cmdParamList = new List<string>();

            try
            {
                if (!string.IsNullOrWhiteSpace(commandSyntax) && commandSyntax.Contains(PARAM_BEGIN) && commandSyntax.Contains(PARAM_END))
                {
                    string[] parts = commandSyntax.Split(new[] { PARAM_BEGIN }, StringSplitOptions.None);

                    foreach (string part in parts)
                    {
                        if(!string.IsNullOrWhiteSpace(part) && part.Contains(PARAM_END))
                        {
                            int fragEndPos = part.IndexOf(PARAM_END);
                            // Example: "PWR [prm:level] ON" splits into "PWR " and "level] ON";
                            // only the second contains "]", so "level" is added. The bound check
                            // holds here, because Contains has already found the marker.
                            if (fragEndPos < part.Length) cmdParamList.Add(part.Substring(0, fragEndPos));
                        }                        
                    }
                }
            }
            catch (Exception) { }


            return cmdParamList;
        }

        #endregion // Public Static Methods
    }
}
