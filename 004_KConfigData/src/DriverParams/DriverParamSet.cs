/*
 * Holds the driver parameters for one command and answers queries against them by parameter name.
 * CopyValidParameters returns a new set with copies of only the valid parameters and leaves this
 * set untouched. GetCommandFragmentParams cuts a command string into literal fragments and
 * parameter fragments, and links each parameter fragment to the first list entry with the same
 * name.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace KConfigData.DriverParams
{
    public class DriverParamSet
    {
        public List<DriverParam> DriverParamList { get; set; }

        public DriverParamSet()
        {
            DriverParamList = new List<DriverParam>();
        }

        #region Public Methods

        public DriverParamSet CopyValidParameters()
        {
            DriverParamSet driverParamSet = new DriverParamSet();

            if (DriverParamList != null && DriverParamList.Count > 0 && DriverParamList.Any(x => x.IsValid))
            {
                // When no entry is valid, the new set keeps the empty list that its constructor
                // made.
                driverParamSet.DriverParamList = DriverParamList.Where(x => x.IsValid).Select(x => x.Copy()).ToList();
            }

            return driverParamSet;
        }

        public string GetMinValue(string paramName)
        {
            string value = string.Empty;
            try
            {
                if (!string.IsNullOrWhiteSpace(paramName) && DriverParamList != null && DriverParamList.Count > 0 && DriverParamList.Any(x => x.Name == paramName))
                {
                    // Names are matched exactly and case-sensitively, and with duplicate names the
                    // first entry wins; no match, or any exception, leaves the empty string.
                    value = DriverParamList.FirstOrDefault(x => x.Name == paramName).GetMinValue();
                }
            }
            catch (Exception) { }

            return value;
        }

        public List<DriverParamFragment> GetCommandFragmentParams(string commandSyntax)
        {
            List<DriverParamFragment> cmdFragList = new List<DriverParamFragment>();

            try
            {
                if (!string.IsNullOrWhiteSpace(commandSyntax))
                {
                    // Example: "VOL [prm:lvl] DB" splits into "VOL ", which becomes a Fragment,
                    // and "lvl] DB", which splits on "]" into Param "lvl" followed by Fragment "
                    // DB".
                    string[] parts = commandSyntax.Split(new[] { DriverParam.PARAM_BEGIN }, StringSplitOptions.None);

                    foreach (string part in parts)
                    {
                        // Whitespace-only parts, such as the empty text before a leading marker,
                        // are dropped.
                        if (!string.IsNullOrWhiteSpace(part))
                        {
                            if (part.Contains(DriverParam.PARAM_END))
                            {
                                string[] fragments = part.Split(new[] { DriverParam.PARAM_END }, StringSplitOptions.None);
                                // Only the first two pieces are used, so text after a second "]"
                                // in the same part is not added. A Fragment is added even when
                                // fragments[1] is empty, as at the end of the string.
                                if (fragments.Length > 1)
                                {
                                    //do cmd param
                                    DriverParamFragment cmdPrm = new DriverParamFragment(fragments[0], DriverParamFragmentType.Param);

                                    //link param to list
                                    if (DriverParamList != null && DriverParamList.Count > 0)
                                    {
                                        // Param is set only when the list has entries, and it is
                                        // null when no name matches.
                                        cmdPrm.Param = DriverParamList.FirstOrDefault(x => x.Name == cmdPrm.Content);
                                    }

                                    cmdFragList.Add(cmdPrm);
                                    cmdFragList.Add(new DriverParamFragment(fragments[1], DriverParamFragmentType.Fragment));
                                }
                            }
                            else
                            {
                                //do cmd fragment
                                cmdFragList.Add(new DriverParamFragment(part, DriverParamFragmentType.Fragment));
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                // On any exception, the whole input is added as one literal Fragment after
                // whatever was already collected.
                cmdFragList.Add(new DriverParamFragment(commandSyntax, DriverParamFragmentType.Fragment));
            }

            return cmdFragList;
        }

        #endregion //  Public Methods
    }
}
