/*
 * Builds the SDC module by passing every argument straight to a new SDCManager and returning it as
 * a GUIMasterModule, so each call creates a separate instance.
 */
using CalraVia.Core.Resources;
using CalraVia.GUIMasterCommon;
using CalraVia.GUI.Template.v2;
using CalraVia.Core.Logging;
using CalraVia.GUIDirector.BabelFishDataImport;

namespace CalraVia.GUIDirector.Factories
{
    internal class SDCFactory
    {
        internal GUIMasterModule GetModule(BTThemeParser themeParser, string brand, string applicationName, string basePath, string exchangeFolder, string mhzPath, string tmpMhzPath, string moduleXmlPath, TxtResourceManager resourceManager, string langCode, bool textID, int logLevel, Logger logger)
        {
            // Arguments are positional, and resourceManager comes before moduleXmlPath here, the
            // reverse of this method's own parameter order.
            return new CalraVia.SDC.SDCManager(themeParser, brand, applicationName, basePath, exchangeFolder, mhzPath, tmpMhzPath, resourceManager, moduleXmlPath, langCode, textID, logLevel, logger);
        }
    }
}
