/*
 * Sends protocol messages chosen in the form's command grids to the open communication core and
 * logs each one in the communication flow list. A message goes out whole through
 * createSendMessage, or split by a byte limit into blocks held in the shared blockedMessage array,
 * with ackNackBlockedFrames counting the blocks still to send; sendBlockedFrames or
 * sendBlockedNFZFrames send one block per call. Font char messages loaded from an .NFZ file take
 * their own path, which walks msgNFZ and uses isNfzBlockActive and numBlockToSend to tell its
 * blocks apart. Before an execute message is sent, checkExecuteTypeMessage requires a file or text
 * that fits its category, and the browse handlers pick that file and write it into the selected
 * message. The shared action field labels log entries and error dialogs for the step under way and
 * is set back to None when a step runs through.
 */
namespace Nit.Pelsario.Harness
{
    #region using directives

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using System.Xml.Serialization;

    using Nit.Pelsario.Comm.Command;
    using Nit.Pelsario.Comm.Core;
    using Nit.Pelsario.Comm.SessionManager;
    using Nit.Pelsario.MultimediaHelper;
    using Nit.Pelsario.MultimediaLib;
    using Message = Nit.Pelsario.Comm.Command.Message;

    #endregion using directives

    /// <summary>
    /// Unique class of SIMULATOR.
    /// </summary>
    public partial class HarnessForm : Form
    {
        #region Send Controls

        /// <summary>
        /// Manage the instance of the message by its type.
        /// </summary>
        /// <param name="sender">instance the button</param>
        /// <param name="e">instance EventArgs</param>
        private void btnSendMessage_Click(object sender, EventArgs e)
        {
            // A null core object means no communication has been opened, so nothing can be sent
            // and the user is told so instead.
            if (this.coreObj == null)
            {
                showMessageNotStartedCommunication();
            }
            else
            {
                try
                {
                    // maxByte stays 0 unless the block-size text box holds a number that parses.
                    int maxByte = 0;

                    // The button name picks the side. The HC branch and the HS branch repeat the
                    // same steps, but only the HC branch looks for NFZ font char messages.
                    if (((Button)sender).Name == "btnSendMessageHC")
                    {
                        if (this.propGridCommandHC.SelectedObject != null)
                        {
                            // An empty block-size box sends the selected message whole. Any text
                            // in it must parse as an int and splits the message into blocks of
                            // that many bytes.
                            if (string.IsNullOrEmpty(this.txtSendMaxByteHC.Text))
                            {
                                // When the one-argument isNFZMessage returns true it has already
                                // started the NFZ block sending itself, so the plain send must be
                                // skipped here.
                                if (isNFZMessage(this.propGridCommandHC.SelectedObject)) { return; }
                                createSendMessage(this.propGridCommandHC.SelectedObject);

                                // resetSentMessage reruns the list box selection handler, so the
                                // grid is filled again from the selected entry before the next
                                // send.
                                resetSentMessage();
                            }
                            else
                            {
                                maxByte = 0;
                                // TryParse fails on text such as "12a" or on a value beyond int
                                // range; the box gets focus so the user can correct it.
                                if (!int.TryParse(this.txtSendMaxByteHC.Text, out maxByte))
                                {
                                    MessageBox.Show("The value must be a number", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    this.txtSendMaxByteHC.Focus();

                                    return;
                                }

                                // The two-argument overload only loads NFZmessagesCount from
                                // msgNFZ. sendNFZMessage then splits the first char message by
                                // maxByte and sends it.
                                if (isNFZMessage(this.propGridCommandHC.SelectedObject, maxByte))
                                {
                                    sendNFZMessage(maxByte);
                                    return;
                                }

                                // The count starts at the number of blocks, so with 3 blocks the
                                // first call to sendBlockedFrames sends index 3 - 3 = 0.
                                this.blockedMessage =
                                    CommonForCommands.getBlockMessages(
                                        (IMessage)this.propGridCommandHC.SelectedObject,
                                        maxByte);

                                this.ackNackBlockedFrames = this.blockedMessage.Length;
                                sendBlockedFrames();

                            }
                        }
                        return;
                    } ////

                    if (((Button)sender).Name == "btnSendMessageHS")
                    {
                        if (this.propGridCommandHS.SelectedObject != null)
                        {
                            // The simulator side has no NFZ check; an empty box sends the grid's
                            // object whole, just as on the HC side.
                            if (string.IsNullOrEmpty(this.txtSendMaxByteHS.Text))
                            {
                                createSendMessage(this.propGridCommandHS.SelectedObject);
                                resetSentMessage();

                            }
                            else
                            {
                                maxByte = 0;
                                if (!int.TryParse(this.txtSendMaxByteHS.Text, out maxByte))
                                {
                                    MessageBox.Show("The value must be a number", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    this.txtSendMaxByteHS.Focus();

                                    return;
                                }

                                // Same block split as the HC side: the block array and its count
                                // are shared fields, so only one blocked set can be in progress at
                                // a time.
                                this.blockedMessage =
                                    CommonForCommands.getBlockMessages(
                                        (IMessage)this.propGridCommandHS.SelectedObject,
                                        maxByte);

                                this.ackNackBlockedFrames = this.blockedMessage.Length;
                                sendBlockedFrames();
                            }
                        }
                        return;
                    }  ////
                }
                catch (Exception ex)
                {
                    // Any failure in either branch shows the exception text, re-enables the send
                    // controls and calls resetBlockedMessage before the user can try again.
                    MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    EnableSendMessage(true);
                    resetBlockedMessage();
                }
            }

        }
        
        /// <summary>
        /// Reruns the list box selection handler that matches the form caption, passing a null
        /// EventArgs; a caption matching neither constant does nothing.
        /// </summary>
        private void resetSentMessage ()
        {
            // reset controls data
            if (this.Text == CAPTION_HARNESS)
                lstboxCommands_SelectedValueChanged(this.lstboxCommandsHC, null);
            else if (this.Text == CAPTION_SIMULATOR)
                lstboxCommandsHS_SelectedValueChanged(this.lstboxCommandsHS, null);
        }

        /// <summary>
        /// Sends the next block of blockedMessage; the ACK of each block sends the one after. When
        /// the count is zero, it reports the end of the blocked set and clears it.
        /// </summary>
        private void sendBlockedFrames()
        {
            // A call made while enableSendMessage is false does nothing, not even the end-of-set
            // report below.
            if (!this.enableSendMessage) return;

            if (this.ackNackBlockedFrames == 0)
            {
                // blockedMessage is null when no set was started, so the end report fires only for
                // a set that was being sent, and only once, since the array is cleared right
                // after.
                if (this.blockedMessage != null)
                    // Session order of command
                    coreObj_OnBlockedMessagesEndSending(true);

                this.blockedMessage = null;
            }
            else
            {
                // Sending is disabled before the block so another click cannot interleave a
                // message. ackNackBlockedFrames counts the blocks not sent yet.
                EnableSendMessage(false);
                // With 4 blocks, counts of 4, 3, 2 and 1 select indexes 0, 1, 2 and 3. Nothing
                // here lowers the count, so it must be lowered between calls for the next block to
                // go out.
                createSendMessage(this.blockedMessage[this.blockedMessage.Length - this.ackNackBlockedFrames]);
            }
        }

        /// <summary>
        /// Same as sendBlockedFrames for NFZ char messages, but the current index is kept in the
        /// numBlockToSend field so createSendNFZBlockMessage can spot the last one.
        /// </summary>
        private void sendBlockedNFZFrames()
        {
            // Same gate as sendBlockedFrames: a call made while sending is disabled is ignored.
            if (!this.enableSendMessage) return;

            if (this.ackNackBlockedFrames == 0)
            {
                // Clearing isNfzBlockActive lets createSendMessage log messages again and makes
                // its error handling use the general dialog.
                this.blockedMessage = null;
                isNfzBlockActive = false;
                // -2 marks that no NFZ block is in progress.
                numBlockToSend = -2;
            }
            else
            {
                // numBlockToSend is stored before the send because createSendNFZBlockMessage
                // compares it with msgNFZ.Count - 1 to spot the last char; with 5 chars and a
                // count of 1 it is 4, the last one.
                this.numBlockToSend = this.blockedMessage.Length - this.ackNackBlockedFrames;
                EnableSendMessage(false);
                createSendNFZBlockMessage(this.blockedMessage[this.numBlockToSend]);
            }
        }

        /// <summary>
        /// Splits the next NFZ char message into blocks of maxbyte bytes and sends its first block;
        /// the ACK of its last block sends the next char. A count of zero sends nothing.
        /// </summary>
        private void sendNFZMessage(int maxbyte)
        {
            // A zero count means no chars are left, so nothing is split or sent.
            if (NFZmessagesCount == 0) { return; }

            // NFZmessagesCount counts the chars not sent yet, so the next one is at
            // msgNFZ.Count - NFZmessagesCount; one char is sent a call.
            foreach (int msgIndex in countMessageToEnd())
            {
                // countMessageToEnd yields 0 first whenever the count is positive, so the body
                // runs once and breaks. A negative count yields only -1, and then nothing is sent.
                if (msgIndex != -1)
                {
                    // With msgNFZ.Count 6 and NFZmessagesCount 6 the char at index 0 is split;
                    // with a count of 2 it is the char at index 4.
                    this.blockedMessage = CommonForCommands.getBlockMessages(
                        this.msgNFZ[this.msgNFZ.Count - this.NFZmessagesCount], 
                        maxbyte);

                    // Only the blocks of the current char are tracked; the next char waits for
                    // their ACKs.
                    this.ackNackBlockedFrames = this.blockedMessage.Length;
                    // sendBlockedFrames sends the first block of this char. When its count later
                    // reaches zero it reports the end through coreObj_OnBlockedMessagesEndSending.
                    sendBlockedFrames();
                    break;
                }
            }
        }

        /// <summary>
        /// Yields 0 up to NFZmessagesCount - 1 and then -1 as an end marker; a count of 3 gives 0,
        /// 1, 2, -1. The field is read on every step, so changing it during enumeration changes the
        /// sequence.
        /// </summary>
        private IEnumerable<int> countMessageToEnd()
        {
            for (int i = 0; i < this.NFZmessagesCount; i++)
                yield return i;

            yield return -1;
        }

        /// <summary>
        /// Same pattern over ackNackBlockedFrames: a count of 2 gives 0, 1, -1, and a count of zero
        /// gives only -1.
        /// </summary>
        private IEnumerable<int> countBlockedFrames()
        {
            for (int i = 0; i < this.ackNackBlockedFrames; i++)
                yield return i;

            yield return -1;
        }

        /// <summary>
        /// Creating and send the incoming commands
        /// </summary>
        /// <param name="message">instance the message type</param>
        /// <param name="IsExecuteAutomaticAck">special condition with automatic ack execute</param>
        private void createSendMessage(object message, bool IsExecuteAutomaticAck)
        {
            // CreateGeneralMessage is set first, so a failing cast of the message to IMessage is
            // reported under that action.
            this.action = StartingAction.CreateGeneralMessage;
            try
            {
                // FieldFT selects the logged action: Ask maps to AskCreate, Execute to Execute and Resp
                // to ResponseCreate. Any other value is logged as an unknown command.
                byte msgFT = ((IMessage)message).FieldFT;

                if (msgFT == (byte)Message.Type.Ask)
                    this.action = StartingAction.AskCreate;
                else if (msgFT == (byte)Message.Type.Execute)
                {
                    // An execute message without its file or text stops here.
                    // checkExecuteTypeMessage has already warned and re-enabled sending. The
                    // return also skips the reset of action at the end of the method.
                    if (!checkExecuteTypeMessage(message))
                        return;

                    this.action = StartingAction.Execute;
                }
                else if (msgFT == (byte)Message.Type.Resp)
                    this.action = StartingAction.ResponseCreate;
                else
                    this.action = StartingAction.UnknownCommand;

                // The message is added to the command list and the flow view before SendMessage,
                // so its entry stays even if the send then throws.
                addObjectToListCommand(message);

                buildListViewItem(
                    this.listViewComunicationFlow,
                    message,
                    this.action,
                    this.listViewComunicationFlow.Font,
                    View.Details,
                    true,
                    Color.Blue);
                
                // Unlike the one-argument overload, this one neither changes the send controls nor
                // calls setRetrySendMessage before sending.
                coreObj.SendMessage(message);
            }
            catch (FileNotFoundException)
            {
                // The error names the path in txtBrowseHC, whichever side the message came from.
                MessageBox.Show(
                        string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                EnableSendMessage(true);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, this.action);
                EnableSendMessage(true);
            }

            this.action = StartingAction.None;
        }

        /// <summary>
        /// Creating and send the incoming commands
        /// </summary>
        /// <param name="message">instance the message type</param>
        /// 
        private void createSendMessage(object message)
        {
            // txtActive decides whether the send controls are enabled once the message is handed
            // over. It stays true only for an execute message whose isReturnAckOrNack result is
            // not None. Ask, response and unknown messages leave sending disabled.
            this.action = StartingAction.CreateGeneralMessage;
            bool txtActive = true;

            try
            {
                // Mapping as in the other overload, but Ask and Resp log as Ask and Response.
                byte msgFT = ((IMessage)message).FieldFT;
                // Same FT mapping as the overload with the automatic ack flag, but Ask and Resp
                // are logged as Ask and Response instead of AskCreate and ResponseCreate.
                if (msgFT == (byte)Message.Type.Ask)
                {
                    this.action = StartingAction.Ask;
                    txtActive = false;
                }
                else if (msgFT == (byte)Message.Type.Execute)
                {
                    if (!checkExecuteTypeMessage(message))
                        return;

                    this.action = StartingAction.Execute;

                    // isReturnAckOrNack takes a Message, so this cast needs the concrete Message
                    // type, not only IMessage.
                    if (isReturnAckOrNack((Message)message) == StartingAction.None)
                    {
                        txtActive = false;
                    }
                }
                else if (msgFT == (byte)Message.Type.Resp)
                {
                    this.action = StartingAction.Response;
                    txtActive = false;
                }
                else
                {
                    this.action = StartingAction.UnknownCommand;
                    txtActive = false;
                }

                // While isNfzBlockActive is set, the message is sent without an entry in the
                // command list or the flow view.
                if (!isNfzBlockActive)
                {
                    addObjectToListCommand(message);

                    buildListViewItem(
                        this.listViewComunicationFlow,
                        message,
                        this.action,
                        this.listViewComunicationFlow.Font,
                        View.Details,
                        true,
                        Color.Blue);
                }

                // The controls are set before setRetrySendMessage and SendMessage, so a send that
                // throws reaches a catch with them already changed; both catches enable them
                // again.
                EnableSendMessage(txtActive);

                setRetrySendMessage();
                coreObj.SendMessage(message);

            }
            catch (FileNotFoundException)
            {
                MessageBox.Show(
                    string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                EnableSendMessage(true);
            }
            catch (Exception ex)
            {
                // A failure while an NFZ set is active ends the whole set: the flag is cleared and
                // the NFZ error is shown instead of the general dialog.
                if (isNfzBlockActive)
                {
                    isNfzBlockActive = false;
                    MessageBox.Show(
                        string.Format("{0}.\n{1}: {2}",
                        "The NFZ sending failed",
                        "Message error",
                        ex.Message),

                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);

                    EnableSendMessage(true);
                    // This path returns early, so action has to be reset here as well.
                    this.action = StartingAction.None;
                    return;
                }
                showExceptionMessageBoxDialog(ex.Message, this.action);
                EnableSendMessage(true);
            }

            this.action = StartingAction.None;

        }

        /// <summary>
        /// Logs a message without sending it, since no SendMessage call is made here. The FT
        /// mapping matches the one-argument createSendMessage, but there is no execute check, and
        /// during a running session each call moves the command counter on by one.
        /// </summary>
        private void createSendedMessage(object message)
        {
            this.action = StartingAction.CreateGeneralMessage;

            try
            {
                byte msgFT = ((IMessage)message).FieldFT;

                if (msgFT == (byte)Message.Type.Ask)
                    this.action = StartingAction.Ask;
                else if (msgFT == (byte)Message.Type.Execute)
                    this.action = StartingAction.Execute;
                else if (msgFT == (byte)Message.Type.Resp)
                    this.action = StartingAction.Response;
                else
                    this.action = StartingAction.UnknownCommand;

                addObjectToListCommand((IMessage)message);

                if (this.isSessionInExecution)
                {
                    this.actCommandNum++;
                    // With actCommandNum at 2 before the increment and 5 commands in the queue,
                    // the label reads "Session actual command: 3/5".
                    SessionCmdNumLbl.Text = "Session actual command: " + actCommandNum + "/" + session.CommandsQueue.Count.ToString();
                }

                buildListViewItem(
                    this.listViewComunicationFlow,
                    (IMessage)message,
                    this.action,
                    this.listViewComunicationFlow.Font,
                    View.Details,
                    true,
                    Color.Blue);
            }
            catch (FileNotFoundException)
            {
                MessageBox.Show(
                    string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                EnableSendMessage(true);
            }
            catch (Exception ex)
            {
                // Unlike the missing-file case, any other failure leaves the send controls as they
                // were.
                this.showExceptionMessageBoxDialog(ex.Message, this.action);
            }

            action = StartingAction.None;
        }

        /// <summary>
        /// Creating and send the incoming commands by byte blocks
        /// </summary>
        /// <param name="message">instance the message</param>
        private void createSendNFZBlockMessage(object message)
        {
            // Sends one char message of an NFZ set. It uses numBlockToSend, set by
            // sendBlockedNFZFrames, to tell whether this is the last char.
            this.action = StartingAction.CreateGeneralMessage;
            bool txtActive = true;
            bool blockedMessagesEndSending = false;

            // Controlador de bloques dentro del archivo NFZ hasta terminar
            try
            {
                byte msgFT = ((IMessage)message).FieldFT;

                // Only execute messages are checked. Any other FT keeps action at
                // CreateGeneralMessage and txtActive true.
                if (msgFT == (byte)Message.Type.Execute)
                {
                    if (!checkExecuteTypeMessage(message))
                        return;

                    this.action = StartingAction.Execute;

                    if (isReturnAckOrNack((Message)message) == StartingAction.None)
                    {
                        txtActive = false;
                    }
                }

                // blockedMessage was copied from msgNFZ, so index msgNFZ.Count - 1 is its last
                // entry; with 5 chars the end is reported when numBlockToSend is 4. The dialog is
                // modal, so this last block is sent only after the user closes it.
                if (numBlockToSend == msgNFZ.Count - 1)
                {
                    createOpenComunicationResult(
                                                this.Text + ": " + "End extraction and sending NFZ",
                                                StartingAction.EndNFZSending);
                    MessageBox.Show(
                        string.Format("{0}.",
                        "End extraction and sending single font char from .NFZ file"),
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information);
                    blockedMessagesEndSending = true; 
                }

                EnableSendMessage(txtActive);

                setRetrySendMessage();
                // setRetrySendMessage runs before the send here, as it does in the one-argument
                // createSendMessage.
                coreObj.SendMessage(message);

            }
            catch (FileNotFoundException)
            {
                MessageBox.Show(
                    string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                EnableSendMessage(true);
                // Every failure path in this method also calls resetBlockedMessage, along with
                // re-enabling the controls.
                resetBlockedMessage();
            }
            catch (Exception ex)
            {
                // As in createSendMessage, an active NFZ set is ended with its own message, and
                // the general dialog is skipped.
                if (isNfzBlockActive)
                {
                    isNfzBlockActive = false;
                    MessageBox.Show(
                        string.Format("{0}.\n{1}: {2}",
                        "The NFZ sending failed",
                        "Message error",
                        ex.Message),

                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);

                    EnableSendMessage(true);
                    this.action = StartingAction.None;
                    resetBlockedMessage();
                    return;
                }
                showExceptionMessageBoxDialog(ex.Message, this.action);
                EnableSendMessage(true);
                resetBlockedMessage();
            }

            this.action = StartingAction.None;
        }

        /// <summary>
        /// Creates the multimedia Graphics helper on first use and subscribes to its end event only
        /// then, because later calls reuse the same instance. It passes the browsed file path, the
        /// block size and the core object by ref, and any exception from the helper reaches the
        /// caller.
        /// </summary>
        private void sendNFZWithMultimediaHelper(object message, int buffer)
        {
            if (this.mh == null)
            {
                this.mh = new MultimediaHelper.Graphics();
                this.mh.OnNFZBlockedMessagesEndSending +=
                    new MultimediaHelper.Graphics.OnNFZBlockedMessagesEndSendingEventHandler(
                        mh_OnNFZBlockedMessagesEndSending);
            }

            try
            {
                // coreObj is passed by ref, so the helper can replace the form's core object with
                // another instance.
                this.mh.SendNFZFontCharBlockedMessages(
                    this.txtBrowseHC.Text,
                    buffer,
                    ref this.coreObj);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Shows the end of the helper's NFZ sending; ok appears in the text as True or False.
        /// </summary>
        private void mh_OnNFZBlockedMessagesEndSending(bool ok)
        {
            MessageBox.Show(
                        string.Format("{0} '{1}' {2}",
                        "End sending NFZ messages with",
                        ok.ToString(),
                        "response"),

                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information);
        }
        /// <summary>
        /// Manage the instance of the message type NFZ
        /// </summary>
        /// <param name="message">instance the message</param>
        /// <returns>return true if NFZ message.</returns>
        private bool isNFZMessage(object message)
        {
            // The command is matched by its ToString text compared in upper case, and only after
            // an .NFZ file has filled msgNFZ; any other message returns false and the caller sends
            // it normally. On a match, msgNFZ is copied into blockedMessage, the count is set to
            // its length and isNfzBlockActive is raised before the first char goes out.
            if (((IMessage)message).ToString().ToUpper() == "EXECUTEFONTCHAR" &&
                this.msgNFZ != null)
            {
                blockedMessage = msgNFZ.ToArray();
                ackNackBlockedFrames = blockedMessage.Length;
                isNfzBlockActive = true;

                createOpenComunicationResult(this.Text + ": " + "Start extracting and sending NFZ",
                                                StartingAction.StartNFZSending);
                MessageBox.Show(
                    string.Format("{0}.",
                    "Start extracting and sending single font char from .NFZ file"),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information);

                // Only the first char is sent here; each later one needs another call to
                // sendBlockedNFZFrames with a lower count.
                sendBlockedNFZFrames();
            }
            else return false;

            return true;
        }

        /// <summary>
        /// Same name test as the one-argument overload, but it only loads NFZmessagesCount with the
        /// number of chars. It neither logs, shows a dialog nor sets isNfzBlockActive; the caller
        /// sends the chars through sendNFZMessage.
        /// </summary>
        private bool isNFZMessage(object message, int maxByte)
        {
            if (((IMessage)message).ToString().ToUpper() == "EXECUTEFONTCHAR" &&
                this.msgNFZ != null)
            {
                NFZmessagesCount = msgNFZ.Count;
            }
            else return false;

            return true;
        }

        private bool isNFZMessage(string messageName, StartingAction action)
        {
            // Same name test. On a match, each message in msgNFZ is logged with the given action
            // and sent right away, one after another, with no wait for a reply in between.
            if (messageName.ToUpper() == "EXECUTEFONTCHAR" &&
                this.msgNFZ != null)
            {
                foreach (IMessage msg in this.msgNFZ)
                {
                    // Add Command to List Data Command
                    addObjectToListCommand(msg);

                    // Add Command to List View
                    buildListViewItem(
                        this.listViewComunicationFlow,
                        msg,
                        action,
                        this.listViewComunicationFlow.Font,
                        View.Details,
                        true,
                        Color.Blue);

                    // Send the Command
                    coreObj.SendMessage(msg);
                }

                return true;
            }
            else return false;
        }

        /// <summary>
        /// Creating and send the incoming commands with max byte
        /// </summary>
        /// <param name="message">instance the message type</param>
        /// <param name="maxByte">with max byte</param>
        private void createSendMessage(object message, int maxByte)
        {
            // The split is left to coreObj.SendBlockedMessage rather than the blockedMessage
            // fields. Nothing is logged, and a failure other than a missing file does not
            // re-enable the controls.
            this.action = StartingAction.CreateGeneralMessage;

            try
            {
                coreObj.SendBlockedMessage(message, maxByte);

            }
            catch (FileNotFoundException)
            {
                MessageBox.Show(
                    string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                EnableSendMessage(true);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, this.action);
            }

            this.action = StartingAction.None;
        }

        /// <summary>
        /// Check if was selected a correct file before execute the message
        /// </summary>
        /// <param name="message">instance the message</param>
        /// <returns>If the message is correct, it will be true, otherwise false.</returns>
        private bool checkExecuteTypeMessage(object message)
        {
            // is Icon Type message
            if (commandsHIconsMessage.ContainsKey(((IMessage)message).ToString()))
            {
                // Categories are tried in the order icon, audio, font, textual, by the message's
                // ToString; a message in none of them passes the check. Each failed check enables
                // sending again before its warning, because the caller returns without sending.
                if (string.IsNullOrEmpty(this.txtBrowseHC.Text))
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "Select the icon file to send",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.txtBrowseHC.Focus();

                    return false;
                }

                // Icon and audio files use the one-argument GetFileType, while the font check
                // passes FontType as a second argument.
                if (CommonForCommands.GetFileType(this.txtBrowseHC.Text) != FileType.ImageType)
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "The selected file is not a valid file",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.txtBrowseHC.Focus();

                    return false;
                }
            }
            else if (commandsHAudioMessage.ContainsKey(((IMessage)message).ToString()))
            {
                if (string.IsNullOrEmpty(this.txtBrowseHC.Text))
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "Select the audio file to send",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.txtBrowseHC.Focus();

                    return false;
                }

                if (CommonForCommands.GetFileType(this.txtBrowseHC.Text) != FileType.AudioType)
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "The selected file is not a valid file audio",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.txtBrowseHC.Focus();

                    return false;
                }
            }
            else if (commandsHFontMessage.ContainsKey(((IMessage)message).ToString()))
            {
                if (string.IsNullOrEmpty(this.txtBrowseHC.Text))
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "Select the font char to send",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.txtBrowseHC.Focus();

                    return false;
                }
                // A font file must pass GetFileType with FontType given as the second argument;
                // any other result stops the send.
                if (CommonForCommands.GetFileType (
                    this.txtBrowseHC.Text, FileType.FontType) != FileType.FontType)
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "The selected file is not a valid font char",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.txtBrowseHC.Focus();

                    return false;
                }
            }
            else if (commandsHTextualMessage.ContainsKey(((IMessage)message).ToString()))
            {
                // Textual messages need text in txtTextualMessage instead of a file, and focus
                // goes to the write button rather than the path box.
                if (string.IsNullOrEmpty(this.txtTextualMessage.Text))
                {
                    EnableSendMessage(true);
                    MessageBox.Show(
                        "Write a textual message.",
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning);

                    this.btnwriteTextualMsgHC.Focus();

                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Send a automatic ack when executed command is started.
        /// </summary>
        private void sendAutomaticAck()
        {
            // Nothing is sent when commandsHMessage has no ExecuteAck entry.
            if (commandsHMessage.ContainsKey("ExecuteAck"))
            {
                MethodInvoker method = delegate
                {
                    createSendMessage(commandsHMessage["ExecuteAck"], true);
                };
                // Control.Invoke runs the send on the thread that owns the form's handle and waits
                // until it finishes, so the form's controls are touched only from that thread.
                this.Invoke(method);
            }
        }

        #endregion

        #region Selected Index Changed

        /// <summary>
        /// Manage the changes in the ListBox control to show the message type and the properties 
        /// in the PropertyGrid control.
        /// </summary>
        /// <param name="sender">instance the control ListBox for Device Simulator.</param>
        /// <param name="e">instance EventArgs.</param>
        private void lstboxCommandsHS_SelectedValueChanged(object sender, EventArgs e)
        {
            // An empty selection is ignored, so clearing the list box does not reset the grid.
            if (((ListBox)sender).SelectedItem == null) return;
            // setObject gets the selected item's text, the simulator grid and the simulator
            // caption.
            setObject(((ListBox)sender).SelectedItem.ToString(), propGridCommandHS, CAPTION_SIMULATOR);
        }

        #endregion

        #region Open Communication

        /// <summary>
        /// Open the communication for Device Simulator.
        /// </summary>
        /// <param name="sender">instance the control Button</param>
        /// <param name="e">instance EventArgs</param>
        private void btnOpenCommHS_Click(object sender, EventArgs e)
        {
            // A non-null core object means a connection is already open, so a second one is not
            // opened.
            if (this.coreObj != null)
            {
                MessageBox.Show(
                    string.Format("{0}.", "Communication has already open"),
                    CAPTION_SIMULATOR,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);

                return;
            }

            // openSerial uses the port chosen in cmbPortHS. pnlCH is disabled only when the port
            // opens.
            if (!openSerial(cmbPortHS))
                MessageBox.Show(
                    string.Format("{0}", "Communication failed."),
                    CAPTION_SIMULATOR,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);
            else
            {
                this.pnlCH.Enabled = false;
            }
        }

        #endregion

        #region Harness Commands

        /// <summary>
        /// Browsing the file selected for image, audio or font NFZ
        /// </summary>
        /// <param name="sender">instance the control Button</param>
        /// <param name="e">instance EventArgs</param>
        private void btnBrowseFor_Click(object sender, EventArgs e)
        {
            // The earlier selection is cleared first, so a cancelled dialog leaves the command
            // with no file path.
            if (!string.IsNullOrEmpty(this.txtBrowseHC.Text)) this.txtBrowseHC.Text = string.Empty;
            managelblSelectedIcon(string.Empty);

            // With msgNFZ gone, isNFZMessage returns false until another .NFZ file is loaded.
            if (msgNFZ != null)
            {
                msgNFZ.Clear();
                msgNFZ = null;    
            }

            string openFilter = getFilterExtensionForMessage();

            // An empty filter means the selected command is in none of the icon, audio or font
            // sets.
            if (string.IsNullOrEmpty(openFilter))
            {
                MessageBox.Show(
                    "The selected command doesn't need any file to be executed",
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);

                return;
            }

            string selectedFile = openFileDialogWindow(openFilter);

            // A cancelled dialog returns an empty string, so nothing further is filled in.
            if (string.IsNullOrEmpty(selectedFile)) return;

            this.txtBrowseHC.Text = selectedFile;

            managelblSelectedIcon(selectedFile);

            // The chosen file is checked against the command's category and written into the
            // selected message.
            completeIconAudioFontMessage();
        }

        /// <summary>
        /// Get the extension filter according the message selected.
        /// </summary>
        /// <returns>the filter for OpenFileType</returns>
        private string getFilterExtensionForMessage()
        {
            string result = string.Empty;
            IMessage objMsg = (IMessage)this.propGridCommandHC.SelectedObject;

            // Each filter has the OpenFileDialog form of description, then a bar, then the
            // patterns. The first set holding the command's name wins; none gives an empty string.
            if (commandsHIconsMessage.ContainsKey(objMsg.ToString()))
                result = "Image Files(*.BMP;*.JPG;*.GIF;*.PNG)|*.BMP;*.JPG;*.GIF;*.PNG";

            else if (commandsHAudioMessage.ContainsKey(objMsg.ToString()))
                result = "Audio Files(*.RAW)|*.RAW";

            else if (commandsHFontMessage.ContainsKey(objMsg.ToString()))
                result = "Font Files(*.BMP;*.NFZ)|*.BMP;*.NFZ";

            return result;
        }

        /// <summary>
        /// Check if the selected message is a textual message.
        /// </summary>
        /// <returns>true if the selected message is textual</returns>
        private bool getIsTextualMessage()
        {
            bool result = false;
            IMessage objMsg = (IMessage)this.propGridCommandHC.SelectedObject;

            // The selected object's ToString is looked up in the textual command set.
            if (commandsHTextualMessage.ContainsKey(objMsg.ToString()))
                result = true;

            return result;
        }

        /// <summary>
        /// Manage the data to accord the command the is and icon with the
        /// selected file.
        /// </summary>
        private void completeIconAudioFontMessage()
        {
            IMessage objMsg = (IMessage)this.propGridCommandHC.SelectedObject;
            
            try
            {
                // Each category sets its action, checks the file type and writes the path into the
                // message with SetExecuteIconAudioCommand.
                if (commandsHIconsMessage.ContainsKey(objMsg.ToString()))
                {
                    this.action = StartingAction.IconSelection;

                    if (CommonForCommands.GetFileType(this.txtBrowseHC.Text) != FileType.ImageType)
                    {
                        MessageBox.Show(
                            "The selected file is not a valid file",
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);

                        this.txtBrowseHC.Focus();

                        // Only the icon branch resets action before returning; the audio and font
                        // branches return without it.
                        this.action = StartingAction.None;
                        return;
                    }
                    CommonForCommands.SetExecuteIconAudioCommand(objMsg, this.txtBrowseHC.Text);
                } //// Icon
                else if (commandsHAudioMessage.ContainsKey(objMsg.ToString()))
                {
                    this.action = StartingAction.AudioSelection;

                    if (CommonForCommands.GetFileType(this.txtBrowseHC.Text) != FileType.AudioType)
                    {
                        MessageBox.Show(
                            "The selected file is not a valid file audio",
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);

                        this.txtBrowseHC.Focus();

                        return;
                    }
                    CommonForCommands.SetExecuteIconAudioCommand(objMsg, this.txtBrowseHC.Text);
                } //// Audio
                else if (commandsHFontMessage.ContainsKey(objMsg.ToString()))
                {
                    this.action = StartingAction.FontSelection;

                    if (CommonForCommands.GetFileType(this.txtBrowseHC.Text,
                        FileType.FontType) != FileType.FontType)

                    {
                        MessageBox.Show(
                            "The selected file is not a valid font char",
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);

                        this.txtBrowseHC.Focus();

                        return;
                    }

                    // A font file ending in .NFZ, in any case, becomes the msgNFZ list that
                    // isNFZMessage looks for. Any other font file is written into the message like
                    // an icon.
                    if (new FileInfo(this.txtBrowseHC.Text).Extension.ToUpper() == ".NFZ")
                        msgNFZ = CommonForCommands.GetMessagesNFZ(
                            objMsg,
                            this.txtBrowseHC.Text);
                    else
                        CommonForCommands.SetExecuteIconAudioCommand(objMsg, this.txtBrowseHC.Text);
                } //// Font
            }
            catch (FileNotFoundException)
            {
                MessageBox.Show(
                    string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                EnableSendMessage(true);
            }
            catch (Exception ex)
            {
                this.showExceptionMessageBoxDialog(ex.Message, this.action);
                EnableSendMessage(true);
                // resetListMessageInfo reloads the selected command, so the grid is filled again
                // after the failure.
                resetListMessageInfo();
            }
            // Refresh shows the properties that were just written into the selected object.
            this.propGridCommandHC.Refresh();
            this.action = StartingAction.None;
        }

        /// <summary>
        /// Same caption-based reload as resetSentMessage; a caption matching neither constant does
        /// nothing.
        /// </summary>
        private void resetListMessageInfo ()
        {
            if (this.Text == CAPTION_HARNESS)
                lstboxCommands_SelectedValueChanged(this.lstboxCommandsHC, null);
            else if (this.Text == CAPTION_SIMULATOR)
                lstboxCommandsHS_SelectedValueChanged(this.lstboxCommandsHS, null);
        }

        /// <summary>
        /// A FileType other than image or audio leaves action as it was. Unlike
        /// completeIconAudioFontMessage, this checks no file type and has no NFZ handling: all
        /// three categories write the path through SetExecuteIconAudioCommand.
        /// </summary>
        private void completeIconAudioMessage(FileType type)
        {
            if (type == FileType.ImageType)
                this.action = StartingAction.IconSelection;
            else if (type == FileType.AudioType)
                this.action = StartingAction.AudioSelection; 
            
            IMessage objMsg = (IMessage)this.propGridCommandHC.SelectedObject;
            try
            {
                if (commandsHIconsMessage.ContainsKey(objMsg.ToString()))
                {
                    CommonForCommands.SetExecuteIconAudioCommand(objMsg, this.txtBrowseHC.Text);
                } //// Icon
                else if (commandsHAudioMessage.ContainsKey(objMsg.ToString()))
                {
                    CommonForCommands.SetExecuteIconAudioCommand(objMsg, this.txtBrowseHC.Text);
                } //// Audio
                else if (commandsHFontMessage.ContainsKey(objMsg.ToString()))
                {
                    CommonForCommands.SetExecuteIconAudioCommand(objMsg, this.txtBrowseHC.Text);
                } //// Font
            }
            catch (FileNotFoundException)
            {
                MessageBox.Show(
                    string.Format("{0}: {1}", "Not file found", this.txtBrowseHC.Text),
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                EnableSendMessage(true);
            }
            catch (Exception ex)
            {
                this.showExceptionMessageBoxDialog(ex.Message, this.action);
                EnableSendMessage(true);
            }
            this.propGridCommandHC.Refresh();
            this.action = StartingAction.None;
        }

        #endregion Harness Commands

        #region General Command

        /// <summary>
        /// Create the command for harness.
        /// </summary>
        /// <param name="sender">instance object the button</param>
        /// <param name="e">instance of EventArgs.</param>
        private void btnSendGeneralCmdHc_Click(object sender, EventArgs e)
        {
            // The harness side checks the core object before reading any of its text boxes.
            if (this.coreObj == null)
            {
                showMessageNotStartedCommunication();
            }
            else if (string.IsNullOrEmpty(this.txtFTHc.Text) ||
                string.IsNullOrEmpty(this.txtFCHc.Text) ||
                string.IsNullOrEmpty(this.txtPDHc.Text))
            {
                // FT, FC and PD must all be filled; INFO may be empty and is passed on as it is.
                MessageBox.Show(
                    "The message has not been completed.",
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);
            }
            else
                createGeneralMessage(
                    this.txtFTHc.Text, this.txtFCHc.Text, this.txtPDHc.Text, this.txtINFOHc.Text);
        }

        /// <summary>
        /// Create the command for simulator.
        /// </summary>
        /// <param name="sender">instance object the button</param>
        /// <param name="e">instance of EventArgs.</param>
        private void btnSendGeneralCmdHs_Click(object sender, EventArgs e)
        {
            // Same checks as the harness version, but the simulator's text boxes are read.
            if (this.coreObj == null)
            {
                showMessageNotStartedCommunication();
            }
            else 
            if (string.IsNullOrEmpty(this.txtFTHs.Text) ||
                string.IsNullOrEmpty(this.txtFCHs.Text) ||
                string.IsNullOrEmpty(this.txtPDHs.Text))
            {
                // The message is not built while any of FT, FC or PD is still empty.
                MessageBox.Show(
                    "The message has not been completed.",
                    this.Text,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);
            }
            else
                createGeneralMessage(
                    this.txtFTHs.Text, this.txtFCHs.Text, this.txtPDHs.Text, this.txtInfoHs.Text);

            return;
        }

        #endregion General Command
    }
}
