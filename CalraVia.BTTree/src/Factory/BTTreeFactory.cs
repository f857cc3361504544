using CalraVia.BTTree.Manager;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.Template.v2;

namespace CalraVia.BTTree.Factory
{
  /// <summary>
  /// Builds the tree component of a step; conf must be a BTTreeConfiguration.
  /// </summary>
  public class BTTreeFactory
  {
    public SDCComponent GetSDCComponent(BTThemeParser themeParser, string brandCode, string basePath, TxtResourceManager rm,
                                        SDCComponentConfiguration conf, string langCode, bool textId)
    {
      var configuration = conf as BTTreeConfiguration;
      return new BTTreeManager(themeParser, brandCode, basePath, rm, configuration.XmlFileName, langCode, textId);
    }
  }
}
