namespace CalraVia.SDC
{
    /// <summary>
    /// Provide data to a subscriber control.
    /// </summary>
    /// <param name="arg">Previously set data object.</param>
    /// <returns>The requested data.</returns>
    public delegate object GetDataForControlEventHandler(object arg);
    /// <summary>
    /// Notify that a save is required.
    /// </summary>
    /// <returns>True if data where saved.</returns>
    public delegate bool TrySaveRequiredEventHandler();

}
