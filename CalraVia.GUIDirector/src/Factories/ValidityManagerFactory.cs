/*
 * Returns the module supplied by ValidityManager.GetInstance and passes resources, language, log
 * path and log level through unchanged; no constructor is called here.
 */
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Resources;
using System.Xml.XPath;
using CalraVia.BTValidityManager;

namespace CalraVia.GUIDirector.Factories
{
    internal class ValidityManagerFactory
    {
        public GUIMasterModule GetModule(TxtResourceManager master, string language, string logPath, int logLevel)
        {
            return ValidityManager.GetInstance(master, language, logPath, logLevel);
        }

    }
}
