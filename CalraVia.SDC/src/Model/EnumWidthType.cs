/*
 * Enumerations classifying a layout column's kind and whether a width is fixed or
 * percentage-based.
 */
namespace CalraVia.SDC.Model
{
    internal enum ColumnType
    {
        Normal = 0,
        Splitter,
        Unknown,
    }
    internal enum WidthType
    {
        Fixed = 0,
        Percentuage,
        Unknown,
    }
}
