namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// A parameter of a node shown in the property grid.
    /// </summary>
    internal class Parameter : ModelEntity
    {
        internal Parameter()
            : base()
        {
            IdCat = string.Empty;
        }

        /// <summary>
        /// Id of the category that holds the parameter.
        /// </summary>
        internal string IdCat { get; set; }

        /// <summary>
        /// Id of the tree node whose text is the value of the parameter; null when none.
        /// </summary>
        internal string LinkedNodeId { get; set; }

        /// <summary>
        /// Position among the parameters of the same leaf: the position in the file.
        /// </summary>
        internal int Progr
        {
            get { return Order; }
        }

        internal bool IsComputed { get; set; }

        internal ComputedInfo ComputedInfo { get; set; }

        internal int TrackBarMin { get; set; }

        internal int TrackBarMax { get; set; }

        internal int TrackBarStep { get; set; }

        internal bool TrackBarIsPercentage { get; set; }

        internal float TrackBarTextValueRatio { get; set; }
    }
}
