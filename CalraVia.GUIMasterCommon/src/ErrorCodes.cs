namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Error codes identifying error returned from the GuiMaster
    /// </summary>
    public enum ErrorCodes
    {
        /// <summary>
        /// Not initialized Error Code. This value should never returned since it means that there is a coding error
        /// </summary>
        undefined = -1,

        /// <summary>
        /// Process has not been accomplished, not cancellable temporary folder
        /// </summary>
        cantCancelTmpDir = 1,

        /// <summary>
        /// Process has not been accomplished, ini file of the gui master has been altered
        /// </summary>
        alteredIniFile = 2,

        /// <summary>
        /// Process has not been accomplished, encoding HMAC has failed
        /// </summary>
        cantEncodeHMAC = 3,

        /// <summary>
        /// Process has not been accomplished, unable to copy folder
        /// </summary>
        unableToCopyFolder = 4,

        /// <summary>
        /// Process has not been accomplished, unable to construct the GUI master
        /// </summary>
        cantConstructGUIMaster = 10
    }
}
