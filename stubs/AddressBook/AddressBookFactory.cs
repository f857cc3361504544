// Stand-in for the product's address book component of the step panel, which is not in the
// repository: its factory and configuration, giving a plain component that shows the address book file.
using System.IO;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.GUI.Template.v2;
using SDCComponentTest;

namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// The element addressbook: file (relative to the module's base path) is the address book.
    /// </summary>
    public class AddressBookConfiguration : SDCComponentConfiguration
    {
        public AddressBookConfiguration(XmlNode node)
        {
            File = node.Attributes["file"].Value;
        }

        public string File { get; private set; }
    }

    public class AddressBookFactory
    {
        public SDCComponent GetSDCComponent(string brand, string applicationName, string basePath, TxtResourceManager rm,
            SDCComponentConfiguration configuration, string langCode, bool textId, Logger logger, BTThemeParser tp)
        {
            return new MySDCComponent(Path.Combine(basePath, ((AddressBookConfiguration)configuration).File));
        }
    }
}
