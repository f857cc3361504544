namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Bounds, both included, of a numeric range parameter.
    /// </summary>
    internal class Range
    {
        internal Range(int min, int max)
        {
            Min = min;
            Max = max;
        }

        internal int Min { get; private set; }

        internal int Max { get; private set; }
    }
}
