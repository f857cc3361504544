/*
 * Holds fixed file names; GlobalProperties combines MHZFILENAME with folder paths.
 */
namespace CalraVia.GUIMasterCommon
{
	public class GuiMasterCommonConstants
	{
      	public const string DEFAULTPROJECTXMLFILENAME = "project.xml";
        public const string MHZFILENAME = "mhz.mhz";
	}
}
