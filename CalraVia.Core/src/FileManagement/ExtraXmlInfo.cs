using System.Xml;

namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// Descriptor of an extra file: the directory of the device it goes to, its id, name, type and
    /// version. An extra carries it as the entry <see cref="DescriptorName"/> of its archive, one
    /// element <c>&lt;extra dir="" id="" name="" type="" ver=""/&gt;</c>.
    /// </summary>
    public class ExtraXmlInfo
    {
        /// <summary>
        /// Name of the descriptor entry inside an extra's archive.
        /// </summary>
        internal const string DescriptorName = "extra.xml";

        public string Dir { get; set; }

        public string Id { get; set; }

        public string Name { get; set; }

        public string Type { get; set; }

        public string Ver { get; set; }

        internal ExtraXmlInfo Clone()
        {
            return (ExtraXmlInfo)MemberwiseClone();
        }

        /// <summary>
        /// Reads a descriptor file; a missing attribute reads as an empty string.
        /// </summary>
        internal static ExtraXmlInfo Load(string descriptorFile)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(descriptorFile);
            XmlElement extra = doc.DocumentElement;
            return new ExtraXmlInfo
            {
                Dir = extra.GetAttribute("dir"),
                Id = extra.GetAttribute("id"),
                Name = extra.GetAttribute("name"),
                Type = extra.GetAttribute("type"),
                Ver = extra.GetAttribute("ver")
            };
        }

        /// <summary>
        /// This descriptor as the content of <see cref="DescriptorName"/>, for the archive of an extra
        /// being built.
        /// </summary>
        internal string ToXml()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement extra = doc.CreateElement("extra");
            extra.SetAttribute("dir", Dir ?? string.Empty);
            extra.SetAttribute("id", Id ?? string.Empty);
            extra.SetAttribute("name", Name ?? string.Empty);
            extra.SetAttribute("type", Type ?? string.Empty);
            extra.SetAttribute("ver", Ver ?? string.Empty);
            doc.AppendChild(extra);
            return doc.OuterXml;
        }
    }
}
