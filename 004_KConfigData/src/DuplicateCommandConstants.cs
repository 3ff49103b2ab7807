namespace KConfigData
{
    /// <summary>
    /// The answers of the duplicate command dialog: overwrite this one or all, keep this one or all.
    /// Zero is no answer.
    /// </summary>
    public static class DuplicateCommandConstants
    {
        public const int OVERWRITE_YES = 1;
        public const int OVERWRITE_YES_ALL = 2;
        public const int OVERWRITE_NO = 3;
        public const int OVERWRITE_NO_ALL = 4;
    }
}
