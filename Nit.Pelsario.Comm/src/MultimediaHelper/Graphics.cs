using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.MultimediaLib;

namespace Nit.Pelsario.MultimediaHelper
{
    /// <summary>
    /// Sends the glyphs of an NFZ font file, one ExecuteFontChar each (INFO: the Unicode code,
    /// height, width, height, the bits), as blocked messages through the Core; the end of the
    /// last one, or the first that fails, is reported through OnNFZBlockedMessagesEndSending.
    /// </summary>
    public class Graphics
    {
        public delegate void OnNFZBlockedMessagesEndSendingEventHandler(bool ok);

        public event OnNFZBlockedMessagesEndSendingEventHandler OnNFZBlockedMessagesEndSending;

        private Core _core;
        private int _left;

        public void SendNFZFontCharBlockedMessages(string nfzPath, int buffer, ref Core core)
        {
            List<GraphicFont> glyphs;
            using (FileStream nfz = File.OpenRead(nfzPath))
                glyphs = new ImageConverter().GetGraphicObjectsFromNFZ(nfz);

            Close();
            _core = core;
            _left = glyphs.Count;
            _core.OnBlockedMessagesEndSending += Core_OnBlockedMessagesEndSending;
            foreach (GraphicFont glyph in glyphs)
            {
                ushort code = Convert.ToUInt16(glyph.UnicodeName, 16);
                byte height = (byte)glyph.OriginalImage.Height;
                ExecuteFontChar message = new ExecuteFontChar();
                message.FieldINFO = new[] { (byte)(code >> 8), (byte)code, height, (byte)glyph.OriginalImage.Width, height }.Concat(glyph.ByteArray).ToArray();
                message.FieldPD[1] = (byte)(message.FieldINFO.Length >> 8);
                message.FieldPD[2] = (byte)message.FieldINFO.Length;
                _core.SendBlockedMessage(message, buffer);
            }
        }

        /// <summary>Stops listening to the Core.</summary>
        public void Close()
        {
            if (_core != null)
                _core.OnBlockedMessagesEndSending -= Core_OnBlockedMessagesEndSending;
            _core = null;
        }

        private void Core_OnBlockedMessagesEndSending(bool ok)
        {
            if (ok && --_left > 0)
                return;

            Close();
            if (OnNFZBlockedMessagesEndSending != null)
                OnNFZBlockedMessagesEndSending(ok);
        }
    }
}
