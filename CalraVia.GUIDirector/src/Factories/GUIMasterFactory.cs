/*
 * Builds the GUI master module: the factory's only method passes each argument unchanged to the
 * GUIMaster constructor and returns the result as a GUIMasterModule.
 */
using System.Collections;
using CalraVia.GUIMasterCommon;
using CalraVia.GUI.Template.v2;
using CalraVia.SDC;
using CalraVia.BTValidityManager;

namespace CalraVia.GUIDirector.Factories
{
    internal class GUIMasterFactory
    {
        public GUIMasterModule GetModule(BTThemeParser themeParser, Hashtable appAttributesHT, bool textID, bool isValidatorVisible, MenuItems menuItems, SDCManager sdcModule, ValidityManager validityManagerModule)
        {
            // Each call creates a new instance; nothing is cached or shared between calls.
            return new calravia.GUIMaster.GUIMaster(themeParser,appAttributesHT,textID,isValidatorVisible,menuItems,sdcModule,validityManagerModule);
        }  
    }
}
