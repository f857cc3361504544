namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Check modes
    /// </summary>
    public enum CheckModes
    {
        /// <summary>
        /// Stored and returned as int by GlobalProperties, so these numeric values must stay as
        /// they are.
        /// </summary>
        All = 0,
        NoCheck = 1,
        NoCheckPlus = 2
    }
}
