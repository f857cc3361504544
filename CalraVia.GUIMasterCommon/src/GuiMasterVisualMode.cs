namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Mode enumeration for visualizing operation of GUIMaster on PC
    /// </summary>
    public enum GuiMasterVisualMode
    {
        /// <summary>
        /// No initialized and not significant value
        /// </summary>
        Undefined = -1,

        /// <summary>
        /// Nothing will be visualized on PC
        /// </summary>
        Nothing,

        /// <summary>
        /// Only SDC screens will be visualized on PC
        /// </summary>
        Sdc,

        /// <summary>
        /// Only Project and Plant manager screen will be visualized on PC
        /// </summary>
        ProjectAndPlantManager,

        None = Undefined
    }
}
