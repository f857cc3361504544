/*
 * Names of XML attributes in the SDC configuration, kept as internal constants.
 */
namespace CalraVia.SDC.Utility
{
    class SDCConstants
    {

        internal const string SDC_XML_STEP_NAME = "name";
        internal const string SDC_XML_TYPE = "type";
        internal const string SDC_XML_ID = "id";
        internal const string SDC_XML_XMLFILENAME = "xmlfilename";
        internal const string SDC_XML_COLUMN = "column";
        internal const string SDC_XML_WIDTH = "width";

        internal const string SDC_XML_MINSIZE = "minSize"; //for Vertical Spitter
        internal const string SDC_XML_STARTWIDTH = "startWidth";//for Vertical Spitter
        /// <summary>
        /// Event ids use the same "id" attribute name as steps and items, so this equals
        /// SDC_XML_ID.
        /// </summary>
        internal const string SDC_XML_EVENT_ID = "id";



    }
}
