using System.Xml;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.CommandManager
{
    /// <summary>
    /// A command defined by the configuration file rather than compiled.
    /// </summary>
    public interface IMessageSoft : IMessage
    {
    }

    /// <summary>
    /// A command read from a configuration file's element
    /// &lt;command name="..." ft="7D" fc="50" pd="000000" info="..."/&gt; (fields in hex).
    /// </summary>
    public class MessageSoft : Message, IMessageSoft
    {
        public MessageSoft(XmlElement command)
        {
            Name = command.GetAttribute("name");
            FieldFT = Hex(command.GetAttribute("ft"))[0];
            FieldFC = Hex(command.GetAttribute("fc"));
            FieldPD = Hex(command.GetAttribute("pd"));
            FieldINFO = Hex(command.GetAttribute("info"));
        }

        /// <summary>
        /// Bytes of hex text, spaces allowed.
        /// </summary>
        public static byte[] Hex(string text)
        {
            text = text.Replace(" ", string.Empty);
            byte[] bytes = new byte[text.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = System.Convert.ToByte(text.Substring(2 * i, 2), 16);
            return bytes;
        }
    }
}
