/*
 * Lists the recognized import styles; Unknown, the first member, is the default value.
 */
namespace CalraVia.GUIDirector.BabelFishDataImport
{
    internal enum BabelFishStyle
    {
        Unknown,
        BMNE500,
        MH200N
    }

}
