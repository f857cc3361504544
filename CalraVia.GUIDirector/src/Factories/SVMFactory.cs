/*
 * Creates a new SVM module on each call and returns it as a GUIMasterModule.
 */
using System.Xml.XPath;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Factories
{
    internal class SVMFactory
    {
        public GUIMasterModule GetModule(string basePath, string moduleXmlPath, TxtResourceManager resourceManager, string langCode)
        {
            // langCode comes before resourceManager in this constructor call.
            return new SVM.SVM(basePath, moduleXmlPath, langCode, resourceManager);
        }
    }

}
