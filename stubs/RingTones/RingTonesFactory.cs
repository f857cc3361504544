// Stand-in for the product's ring tones component of the step panel, which is not in the
// repository: its factory and configuration, giving a plain component that shows the ring tones folder.
using System.IO;
using System.Xml;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.Template.v2;
using SDCComponentTest;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// The element ringtone: folder (relative to the exchange folder) holds the ring tones.
    /// </summary>
    public class RingTonesConfiguration : SDCComponentConfiguration
    {
        public RingTonesConfiguration(XmlNode node)
        {
            Folder = node.Attributes["folder"].Value;
        }

        public string Folder { get; private set; }
    }

    public class RingTonesFactory
    {
        public SDCComponent GetSDCComponent(string basePath, string langCode, SDCComponentConfiguration configuration,
            string exchangeFolder, BTThemeParser tp)
        {
            return new MySDCComponent(Path.Combine(exchangeFolder, ((RingTonesConfiguration)configuration).Folder));
        }
    }
}
