/*
 * Turns the host's generic component arguments into a GalviVexManager, passing them through
 * unchanged except the configuration, from which only the parameters file path is taken.
 */
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GalviVex.Factory
{
    /// <summary>
    /// Builds the parameter grid of an item of the step panel.
    /// </summary>
    public class GalviVexFactory
    {
        public SDCComponent GetSDCComponent(BTThemeParser tp, string brand, string applicationName, string basePath, string exchangeFolder, string mhzPath, string tmpMhzPath, TxtResourceManager rm, SDCComponentConfiguration conf, string langCode, bool textId, int logLevel, Logger logger)
        {
            // The cast throws unless conf is a GalviVexConfiguration, and a null conf fails when
            // XmlParametersPath is read.
            return new GalviVexManager(tp, brand, applicationName, basePath, exchangeFolder, mhzPath, tmpMhzPath, rm, ((GalviVexConfiguration)conf).XmlParametersPath, langCode, textId, logLevel, logger);
        }
    }
}
