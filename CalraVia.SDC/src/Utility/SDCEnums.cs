namespace CalraVia.SDC.Utility
{
    /// <summary>
    /// Maintain the list of the control that are managed by SDC
    /// forms
    /// </summary>
    public enum SDCControlType
    {
        /// <summary>
        /// Unknown is zero, so it is the default for an unset value.
        /// </summary>
        Unknown = 0,
        BTTree,
        GalviVex,
        BTGUI,
        BTCurveRendering,
        MyTestComponent,
        AddressBook,
        RingTones,
        AddressBookTg
    }

    /// <summary>
    /// SendToSDC Events that can be managed by SDC
    /// </summary>
    public enum SDCMangedEvents
    {
        /// <summary>
        /// Each name pairs the control type that raises the event with the event itself.
        /// </summary>
        GalviVex_PropertyModified,
        BTTree_NodeSelected,
        BTParameterManager_DynamicNodeCountChanged
    } 
}
