/*
 * Parameter-type and command-fragment kinds used by DriverParam and DriverParamSet.
 */
namespace KConfigData.DriverParams
{
    public enum DriverParamFragmentType
    {
        Param,
        Fragment
    }

    public enum DriverParamType
    {
        PossibleValues,
        PossibleInterval
    }
}
