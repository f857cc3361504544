using System.Collections.Generic;
using System.Linq;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.CommandManager
{
    /// <summary>
    /// The registry of the commands: a prototype of each, by name. A received frame becomes the
    /// command whose FT and FC it has.
    /// </summary>
    public static class CommandController
    {
        /// <summary>
        /// Carries a firmware file: INFO is the module id, the load address (4 bytes), the file's
        /// version, release and build, then the file; sent in blocks.
        /// </summary>
        public const string FIRMWARE_UPGRADE = "ExecuteFirmwareUpgrade";

        private static readonly Dictionary<string, IMessage> _commands = Register(
            new AskObjectModel(), new AskFwVersion(), new AskHwVersion(), new AskBuffer(), new AskLingGroup(), new AskConfigurationDescription(), new AskStateElement(),
            new ExecuteAck(), AckContinue(), new ExecuteNack(), new ExecuteTryConnection(), new ExecuteInit(), new ExecuteTestVideo(),
            new ExecuteShowState(), new ExecuteMuteVolume(),
            new Execute("ExecuteTextualMessage", 0x20, 3), new Execute("ExecuteTextualMessageEx", 0x21, 3),
            new Execute("ExecuteBWIcon", 0x30, 3), new Execute("ExecuteGrayIcon", 0x31, 3),
            new Execute("ExecuteColorIconRGB", 0x32, 3), new Execute("ExecuteColorIconYCbCr422", 0x33, 3),
            new Execute("ExecuteBWIconBig", 0x34, 3), new Execute("ExecuteGrayIconBig", 0x35, 3),
            new Execute("ExecuteColorIconRGBBig", 0x36, 3), new Execute("ExecuteColorIconYCbCr422Big", 0x37, 3),
            new Execute("ExecuteAudioTrack", 0x40, 3), new Execute("ExecuteAudioTrackEx", 0x41, 5), new Execute("ExecuteLangAudioTrack", 0x42, 3),
            new ExecuteFontChar(), new Execute(FIRMWARE_UPGRADE, 0x50, 1),
            new Ack(), new Nack(), new ResponseObjectModel(), new ResponseFwVersion(), new ResponseHwVersion(), new ResponseBuffer(),
            new ResponseLingGroup(), new ResponseConfigurationDescription(), new ResponseBufferFree(), new PermisionNackToHOST(),
            new ResponseStateElement(), new ResponseClearStateRegion(), new ResponseClearState(), new ResponseStateElementId(),
            new ResponseStateRegionId(), new ResponseIconGroupDescription(), new ResponseIcon(), new ResponseAudioGroupDescription(),
            new ResponseAudio(), new ResponseFwVersionEx(), new ResponseHwVersionEx(), new ResponseFontGroupDescription(),
            new ResponseFont(), new ResponseBlockSendFragment(), new NAckRegisterSegment());

        /// <summary>
        /// The compiled commands, by name.
        /// </summary>
        public static Dictionary<string, IMessage> CommandsList
        {
            get { return _commands; }
        }

        /// <summary>
        /// The commands of the loaded configuration file, by name; null while it has none.
        /// </summary>
        public static Dictionary<string, IMessageSoft> CommandsListSoft { get; internal set; }

        /// <summary>
        /// The command with this FT and FC: a compiled one first, else a soft one; null when none.
        /// </summary>
        internal static Message Find(byte ft, byte[] fc)
        {
            IEnumerable<IMessage> all = _commands.Values;
            if (CommandsListSoft != null)
                all = all.Concat(CommandsListSoft.Values.Cast<IMessage>());
            return all.Cast<Message>().FirstOrDefault(m => m.FieldFT == ft && m.FieldFC.SequenceEqual(fc));
        }

        private static Message AckContinue()
        {
            ExecuteAck ack = new ExecuteAck { Name = "ExecuteAckCont" };
            ack.FieldPD[0] = 1;
            ack.FieldINFO = new byte[] { 1 };
            return ack;
        }

        private static Dictionary<string, IMessage> Register(params Message[] commands)
        {
            return commands.ToDictionary(c => c.Name, c => (IMessage)c);
        }
    }
}
