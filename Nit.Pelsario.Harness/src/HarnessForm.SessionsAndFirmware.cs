/*
 * Runs XML-scripted communication sessions from two parallel sets of controls (the HS and HC
 * ones), and drives firmware upgrade, device identification and firmware validation through
 * UpdateLib objects. A session start reads the script file, opens or reuses the serial link held
 * in coreObj, attaches the form's handlers to the shared SessionController sc, builds the session
 * and executes it. When the result or error event arrives, endWorkingSession detaches those
 * handlers and may close the link. The Updater and DeviceInformation objects are replaced on each
 * click and dropped after their final result event.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.Comm.Command;
using System.IO.Ports;
using System.IO;
using System.Runtime.CompilerServices;
using System.Xml.Serialization;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.UpdateLib;

namespace Nit.Pelsario.Harness
{
    public partial class HarnessForm : Form
    {
        #region EVENTS HANDLERS

        /// <summary>
        /// Starts a session from the HS controls. The script must be non-empty XML and contain a
        /// "session" node before any port is touched. The link is opened only when none exists, or
        /// reopened when the script carries its own "Communication" settings. Any exception is
        /// reported naming the current action, and the session is ended.
        /// </summary>
        private void btnStartSessionHS_Click(object sender, EventArgs e)
        {
            // Set first so that an exception message in the catch block can name the action being
            // carried out.
            action = StartingAction.StartSection;
            if (!String.IsNullOrEmpty(fileScriptPath))
            {
                try
                {
                    string internalMessage;
                    // read xml session
                    xmlSessions = Common.XmlStringFromFile(fileScriptPath);
                    // Common.XmlStringFromFile returns an empty result for an unreadable or empty
                    // file, so that case is stopped here before any communication is opened.
                    if (String.IsNullOrEmpty(xmlSessions))
                    {
                        MessageBox.Show(String.Format("{0}: {1} {2}.",
                            "The selected file",
                            fileScriptPath,
                            " is empty or it is not a valid xml file"),
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        return;
                    }
                    internalMessage = string.Empty;
                    // The whole file must hold a "session" fragment; without it
                    // CreateSessionFromXml would have nothing to build from.
                    if (String.IsNullOrEmpty(Common.XmlNodeFromFile(fileScriptPath, "session", out internalMessage)))
                    {
                        MessageBox.Show(String.Format("{0}: {1} {2}.",
                            "The selected file",
                            fileScriptPath,
                            "has not an xml fragment for session"),
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        return;
                    }
                    // open communication - serial port
                    if (coreObj == null)
                    {
                        // openSerial takes the script text and the HS port combo, so the port
                        // comes from the combo and the other settings from the XML.
                        if (!openSerial(xmlSessions, cmbPortHS))
                        {
                            MessageBox.Show(String.Format("{0}", "Communication failed."), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                    }
                    else
                    {
                        // A link that is already open is kept unless the script reconfigures the
                        // port, in which case it is closed and reopened with the new settings.
                        if (coreObj.IsConnected)
                        {
                            string communicationText = string.Empty;
                            // verify if the xml try to reconfigurate rs232
                            if (!String.IsNullOrEmpty(Common.XmlNodeFromFile(fileScriptPath, "Communication", out communicationText)))
                            {
                                closeSerial();
                                if (!openSerial(xmlSessions, cmbPortHS))
                                {
                                    MessageBox.Show(String.Format("{0}", "Communication failed."), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                            }
                        }
                    }

                    // prepare session as sessioncontroller object
                    if (sc == null)
                        sc = new SessionController();
                    // The handlers are attached on every start; endWorkingSession detaches one
                    // pair, which keeps the count at one per running session.
                    sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                    sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
                    session = sc.CreateSessionFromXml(xmlSessions);
                    setRetrySendMessage();
                    int maxByte = 0;
                    // An empty box leaves maxByte at 0, which is what the session then receives as
                    // its maximum message length.
                    if (!String.IsNullOrEmpty(txtSendMaxByteHS.Text))
                    {
                        // The key filter lets only digits and backspace through, but a long entry
                        // such as "99999999999" still overflows int and fails TryParse here.
                        if (!int.TryParse(txtSendMaxByteHS.Text, out maxByte))
                        {
                            MessageBox.Show("The value must be a number", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            // a failed start: the handlers just added come off again
                            endWorkingSession();
                            return;
                        }
                    }
                    // Set after CreateSessionFromXml, so the value from the text box overrides
                    // whatever the script supplied.
                    session.MaxMsgLenght = maxByte;
                    // execute a single session
                    sc.Execute(session);
                }
                catch (Exception ex)
                {
                    // Enum.Format with "G" prints the action's name, for example "StartSection".
                    string messageShown = String.Format("{0}: {1}.\n{2}: {3}",
                        "An exception occures during action ", Enum.Format(typeof(StartingAction), action, "G"),
                        "Exception message", ex.Message);
                    MessageBox.Show(messageShown, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    // The send controls are re-enabled and the session is ended, which also
                    // detaches the controller handlers attached above.
                    action = StartingAction.None;
                    EnableSendMessage(true);
                    endWorkingSession();
                    // sc is null when the exception came before the controller was created.
                    if (sc != null && sc.SessionInExecution)
                    {
                        // The controller and session are discarded only while the controller still
                        // reports a running session, so the next start builds a fresh controller.
                        session = null;
                        sc = null;
                    }
                }
                finally
                {
                }
            }
            else
            {
                // With no script path selected, focus moves to the HS browse button so the user
                // can pick a file.
                MessageBox.Show("Select a file to execute a session.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                btnSearchFileHS.Focus();
            }
            // Reached after a completed start or a caught exception; the early returns inside the
            // try leave the method before this line.
            action = StartingAction.None;
        }

        /// <summary>
        /// Lists every queued session item in the command list. Received items are added to the
        /// flow view in blue and sent items in red. Items with any other direction go only to the
        /// command list.
        /// </summary>
        private void showQueueSession(Queue<SessionItem> items)
        {
            foreach (SessionItem si in items)
            {
                addObjectToListCommand(si.Message);
                if (si.Direction == SessionItem.DirectionType.Receiving)
                {
                    // The list view is updated through Invoke, so this overload can be called from
                    // the controller's thread; Invoke waits for the UI thread before the next item
                    // is processed.
                    this.Invoke((MethodInvoker)delegate { buildListViewItem(listViewComunicationFlow
                            , si.Message
                            , StartingAction.StartSection
                            , listViewComunicationFlow.Font
                            , View.Details
                            , true
                            , Color.Blue); });
                }
                else if (si.Direction == SessionItem.DirectionType.Sending)
                {
                    this.Invoke((MethodInvoker)delegate { buildListViewItem(listViewComunicationFlow
                            , si.Message
                            , StartingAction.StartSection
                            , listViewComunicationFlow.Font
                            , View.Details
                            , true
                            , Color.Red); });
                }
            }
        }

        /// <summary>
        /// Adds each message to the command list and to the flow view in blue. It touches the list
        /// view directly, so it must run on the UI thread.
        /// </summary>
        private void showQueueSession(Queue<IMessage> messages)
        {
            foreach (IMessage message in messages)
            {
                addObjectToListCommand(message);
                buildListViewItem(listViewComunicationFlow
                    , message
                    , StartingAction.StartSection
                    , listViewComunicationFlow.Font
                    , View.Details
                    , true
                    , Color.Blue);
            }
        }

        /// <summary>
        /// Attaches or detaches both controller handlers together; with no controller it does
        /// nothing.
        /// </summary>
        private void initSessionControllerEvent(bool add)
        {
            if (sc == null)
                return;
            if (add)
            {
                sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
            }
            else
            {
                // Removal with a new delegate instance works because delegates compare equal by
                // target and method; each call removes one subscription.
                sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
            }
        }

        /// <summary>
        /// Raised by the controller when a session finishes: the exchanged commands are shown, then
        /// the session is ended.
        /// </summary>
        private void sc_OnSessionResult(Session sessionResult)
        {
            showQueueSession(sessionResult.CommandsQueue);
            endWorkingSession();
        }

        /// <summary>
        /// Reports the controller's error code by name and ends the session, so the handlers come
        /// off and the link may be closed.
        /// </summary>
        private void sc_OnSessionError(Core.Error error)
        {
            MessageBox.Show(String.Format("{0}: {1}", "Session exception type", Enum.Format(typeof(Core.Error), error, "G")), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            endWorkingSession();
        }

        /// <summary>
        /// Starts a session from the HC controls. It follows the same checks and link handling as
        /// the HS start. It also applies the retry count and maximum message size from the helpers,
        /// shows the command counter and keeps the result of Execute.
        /// </summary>
        private void btnStartSessionHC_Click(object sender, EventArgs e)
        {
            action = StartingAction.StartSection;
            if (!String.IsNullOrEmpty(fileScriptPath))
            {
                try
                {
                    string internalMessage;
                    // read xml session
                    xmlSessions = Common.XmlStringFromFile(fileScriptPath);
                    if (String.IsNullOrEmpty(xmlSessions))
                    {
                        MessageBox.Show(String.Format("{0}: {1} {2}.",
                            "The selected file",
                            fileScriptPath,
                            "is empty or it is not a valid xml file"),
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        return;
                    }
                    // verify if the xml file has sessions
                    internalMessage = string.Empty;
                    if (String.IsNullOrEmpty(Common.XmlNodeFromFile(fileScriptPath, "session", out internalMessage)))
                    {
                        MessageBox.Show(String.Format("{0}: {1} {2}.",
                            "The selected file",
                            fileScriptPath,
                            "has not an xml fragment for session"),
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        return;
                    }
                    // open communication - serial port
                    if (coreObj == null)
                    {
                        // The HC port combo selects the port here, where the HS start used its own
                        // combo.
                        if (!openSerial(xmlSessions, cmbPortHC))
                        {
                            MessageBox.Show(String.Format("{0}", "Communication failed."), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                    }
                    else
                    {
                        if (coreObj.IsConnected)
                        {
                            string communicationText = string.Empty;
                            // verify if the xml try to reconfigurate rs232
                            if (!String.IsNullOrEmpty(Common.XmlNodeFromFile(fileScriptPath, "Communication", out communicationText)))
                            {
                                closeSerial();
                                if (!openSerial(xmlSessions, cmbPortHC))
                                {
                                    MessageBox.Show(String.Format("{0}", "Communication failed."), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                    return;
                                }
                            }
                        }
                    }
                    // prepare session as sessioncontroller object
                    if (sc == null)
                        sc = new SessionController();
                    sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                    sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
                    session = sc.CreateSessionFromXml(xmlSessions);
                    // A helper value below zero leaves the retry count that the script gave; 0 or
                    // more replaces it. Each helper is called twice, once to test and once to
                    // assign.
                    if (getNumberOfRetry() > -1)
                        session.NumOfRetry = getNumberOfRetry();
                    if (getMaxDimMessage() > -1)
                        session.MaxMsgLenght = getMaxDimMessage();
                    // For a script with 5 commands the label starts as "Session actual command:
                    // 0/5", and actCommandNum restarts at 0; endWorkingSession later sets it to
                    // -1.
                    SessionCmdNumLbl.Text = "Session actual command: 0/" + session.CommandsQueue.Count.ToString();
                    actCommandNum = 0;
                    // execute a single session
                    isSessionInExecution = sc.Execute(session);
                }
                catch (Exception ex)
                {
                    string messageShown = String.Format("{0}: {1}.\n{2}: {3}",
                        "An exception occures during action ", Enum.Format(typeof(StartingAction), action, "G"),
                        "Exception message", ex.Message);
                    MessageBox.Show(messageShown, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    action = StartingAction.None;
                    EnableSendMessage(true);
                    endWorkingSession();
                    // As in the HS start, sc can still be null here when the exception came before
                    // the controller was created, hence the null test.
                    if (sc != null && sc.SessionInExecution)
                    {
                        session = null;
                        sc = null;
                    }
                }
            }
            else
            {
                // With no script selected, focus goes to the HC browse button.
                MessageBox.Show("Select a file to execute a session.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                btnSearchFileHC.Focus();
            }
            action = StartingAction.None;
        }

        /// <summary>
        /// Ends the current session: detaches the controller handlers and, depending on the form
        /// caption, closes the link. It then resets the action, the command counter and the
        /// execution flag. It runs from both controller events and from the error paths of both
        /// start handlers.
        /// </summary>
        private void endWorkingSession()
        {
            initSessionControllerEvent(false);
            // The caption decides which checkbox applies: the harness caption reads the HC
            // checkbox and the simulator caption reads the HS one; any other caption closes
            // nothing.
            if (this.Text == CAPTION_HARNESS)
            {
                if (chkCloseCommSectionHC.Checked)
                {
                    // closeSerial also unhooks the core's handlers, so the next open hooks them once
                    closeSerial();
                }
            }
            else if (this.Text == CAPTION_SIMULATOR)
            {
                if (chkCloseCommSectionHS.Checked)
                {
                    // closeSerial also unhooks the core's handlers, so the next open hooks them once
                    closeSerial();
                }
            }
            action = StartingAction.None;
            actCommandNum = -1;
            isSessionInExecution = false;
        }

        /// <summary>
        /// Accepts only numeric characters and backspace, whose key code is 8; any other key press
        /// is marked handled and never reaches the box.
        /// </summary>
        private void txtSendMaxByte_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (Char.IsNumber(e.KeyChar)) return;
            if (Convert.ToInt16(e.KeyChar) == Convert.ToInt16(Keys.Back)) return;
            e.Handled = true;
        }

        private void btnwriteTextualMsgHC_Click(object sender, EventArgs e)
        {
            // The textual message dialog opens only when the selected command needs it; otherwise
            // a warning is shown and nothing opens.
            if (!getIsTextualMessage())
            {
                MessageBox.Show("The selected command doesn't need to write a textual message", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            frmTextualMessage textualMessageForm = new frmTextualMessage();
            textualMessageForm.ShowDialog(this);
        }

        /// <summary>
        /// Unchecking the option writes "0" into the retry box; the isFirstRetry flag is cleared on
        /// any change of the checkbox.
        /// </summary>
        private void chkRetryCmdHS_CheckedChanged(object sender, EventArgs e)
        {
            if (!chkRetryCmdHS.Checked)
                txtRetryHS.Text = "0";
            isFirstRetry = false;
        }

        private void chkRetryCmdHC_CheckedChanged(object sender, EventArgs e)
        {
            if (!chkRetryCmdHC.Checked)
                txtRetryHC.Text = "0";
            isFirstRetry = false;
        }

        /// <summary>
        /// Same filter as the max-byte box: digits and backspace only.
        /// </summary>
        private void txtRetryHC_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (Char.IsNumber(e.KeyChar)) return;
            if (Convert.ToInt16(e.KeyChar) == Convert.ToInt16(Keys.Back)) return;
            e.Handled = true;
        }

        private void txtRetryHS_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (Char.IsNumber(e.KeyChar)) return;
            if (Convert.ToInt16(e.KeyChar) == Convert.ToInt16(Keys.Back)) return;
            e.Handled = true;
        }

        private void txtRetry_Validating(object sender, CancelEventArgs e)
        {
        }

        /// <summary>
        /// Runs when a nested entry changes in the grid, for example one byte inside a byte array.
        /// The parent entry names the array property, and the whole edited array is written back to
        /// the selected message. A top-level change has no parent descriptor and is ignored.
        /// </summary>
        private void propGridCommandHC_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            if (e.ChangedItem.Parent.PropertyDescriptor == null)
                return;
            IMessage currentInfo = null;
            // Names are compared ignoring case, so a property called "FieldINFO" matches
            // "fieldinfo".
            if (e.ChangedItem.Parent.PropertyDescriptor.Name.Equals("fieldinfo", StringComparison.CurrentCultureIgnoreCase))
            {
                currentInfo = propGridCommandHC.SelectedObject as IMessage;
                if (currentInfo != null)
                {
                    currentInfo.FieldINFO = (byte[])e.ChangedItem.Parent.Value;
                    // Refresh makes the grid show the array as it is now stored on the message.
                    propGridCommandHC.Refresh();
                }
            }
            else if (e.ChangedItem.Parent.PropertyDescriptor.Name.Equals("fieldpd", StringComparison.CurrentCultureIgnoreCase))
            {
                currentInfo = propGridCommandHC.SelectedObject as IMessage;
                if (currentInfo != null)
                {
                    ((IParse)currentInfo).FieldPD = (byte[])e.ChangedItem.Parent.Value;
                    propGridCommandHC.Refresh();
                }
            }
            else if (e.ChangedItem.Parent.PropertyDescriptor.Name.Equals("fieldfc", StringComparison.CurrentCultureIgnoreCase))
            {
                currentInfo = propGridCommandHC.SelectedObject as IMessage;
                if (currentInfo != null)
                {
                    ((IParse)currentInfo).FieldFC = (byte[])e.ChangedItem.Parent.Value;
                    propGridCommandHC.Refresh();
                }
            }
        }

        /// <summary>
        /// HS copy of the grid handler above, acting on propGridCommandHS.
        /// </summary>
        private void propGridCommandHS_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            if (e.ChangedItem.Parent.PropertyDescriptor == null)
                return;
            IMessage currentInfo = null;
            if (e.ChangedItem.Parent.PropertyDescriptor.Name.Equals("fieldinfo", StringComparison.CurrentCultureIgnoreCase))
            {
                currentInfo = propGridCommandHS.SelectedObject as IMessage;
                if (currentInfo != null)
                {
                    currentInfo.FieldINFO = (byte[])e.ChangedItem.Parent.Value;
                    propGridCommandHS.Refresh();
                }
            }
            else if (e.ChangedItem.Parent.PropertyDescriptor.Name.Equals("fieldpd", StringComparison.CurrentCultureIgnoreCase))
            {
                currentInfo = propGridCommandHS.SelectedObject as IMessage;
                if (currentInfo != null)
                {
                    ((IParse)currentInfo).FieldPD = (byte[])e.ChangedItem.Parent.Value;
                    propGridCommandHS.Refresh();
                }
            }
            else if (e.ChangedItem.Parent.PropertyDescriptor.Name.Equals("fieldfc", StringComparison.CurrentCultureIgnoreCase))
            {
                currentInfo = propGridCommandHS.SelectedObject as IMessage;
                if (currentInfo != null)
                {
                    ((IParse)currentInfo).FieldFC = (byte[])e.ChangedItem.Parent.Value;
                    propGridCommandHS.Refresh();
                }
            }
        }

        /// <summary>
        /// Clears the previous path and progress, then lets the user pick an XML configuration
        /// file. The file is opened only to check that it can be read, and it is closed in the
        /// finally block. The path is stored only when the open succeeds.
        /// </summary>
        private void btnBrowseFW_Click(object sender, EventArgs e)
        {
            resetTxtBrowseFw();
            resetProgressBar();
            openFileDialog.Filter = @"File XML (*.xml) | *.xml";
            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                Stream myStream = null;

                try
                {
                    if ((myStream = openFileDialog.OpenFile()) != null)
                    {
                        txtBrowseFW.Text = openFileDialog.FileName;
                    }
                }
                catch (Exception ex)
                {
                    // An unreadable file leaves the path box empty, since it was cleared before
                    // the dialog opened.
                    MessageBox.Show("Error: " + ex.Message);
                }
                finally
                {
                    if (myStream != null) myStream.Close();
                }
            }
        }

        /// <summary>
        /// Upgrades firmware using the configuration file named in the path box. An open
        /// communication is required. The XML is parsed into a pelsario object whose device,
        /// firmware and upgrade settings build a new Updater, and the upgrade is then started over
        /// coreObj. Parse or start failures are shown in a message box.
        /// </summary>
        private void btnFwUpgrade_Click(object sender, EventArgs e)
        {
            if (coreObj == null)
            {
                showMessageNotStartedCommunication();
                return;
            }
            try
            {
                String firmwarePath = txtBrowseFW.Text;
                if (String.IsNullOrEmpty(firmwarePath))
                {
                    MessageBox.Show("Select the configuration file.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    txtBrowseFW.Focus();
                    return;
                }
                resetProgressBar();
                pelsario myPelsario;
                myPelsario = Common.parseXML(firmwarePath);
                // The bar works in percent; updateProgressBar scales each reported step to this
                // maximum.
                progrBarFW.Maximum = 100;
                // The progress handler of an earlier click (left by a run that failed or is still
                // going) is detached first, so each step reaches the bar once.
                coreObj.OnProgressStepsSending -= new Core.OnProgressStepsSendingEventHandler(coreObj_OnProgressStepsSending);
                coreObj.OnProgressStepsSending += new Core.OnProgressStepsSendingEventHandler(coreObj_OnProgressStepsSending);
                // A previous Updater that has not given its final result is detached and closed
                // before being replaced, so its late results cannot reach this form.
                if (upd != null)
                {
                    upd.OnBINUpgradeResult -= new Updater.OnBINUpgradeResultEventHandler(upd_OnBINUpgradeResult);
                    upd.Close();
                }
                upd = new Updater(myPelsario.device.moduleid, myPelsario.firmware.pathname, myPelsario.firmware.fileversion, myPelsario.firmware.filerelease, myPelsario.firmware.filebuild, myPelsario.device.buffdim, myPelsario.upgrade.nocheck, myPelsario.upgrade.progresssteps, myPelsario.device.baseAddr);
                upd.OnBINUpgradeResult += new Updater.OnBINUpgradeResultEventHandler(upd_OnBINUpgradeResult);
                // coreObj is passed by reference, so the updater can replace the form's
                // communication object.
                upd.UpdateFirmwareModule(myPelsario.firmware.pathname, myPelsario.device.buffdim, ref coreObj);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        void upd_OnBINUpgradeResult(Updater.UpdateError error, string additional)
        {
            // The updater raises its result on its own thread: the result is shown on the UI
            // thread, after what is already queued there, so its box does not run a second message
            // loop beside the window's. The updater waits until the box is answered, so it goes on
            // after a Downgrade warning once it is read; a close of the communication waits for the
            // sending side, not for the updater.
            if (this.InvokeRequired)
            {
                this.Invoke(new Updater.OnBINUpgradeResultEventHandler(upd_OnBINUpgradeResult), error, additional);
                return;
            }
            // Each result code maps to one message. Only a successful upgrade clears the path and
            // the progress bar; after a failure both stay for another attempt.
            switch (error)
            {
                case Updater.UpdateError.Aborted:
                    MessageBox.Show("Error: the device is yet updated.", this.Text, MessageBoxButtons.OK);
                    break;
                case Updater.UpdateError.Downgrade:
                    MessageBox.Show("Warning: downgrade.", this.Text, MessageBoxButtons.OK);
                    break;
                case Updater.UpdateError.FailedPacketSending:
                    MessageBox.Show("Error: impossible to complete the updating, error while sending upgrade file.", this.Text, MessageBoxButtons.OK);
                    break;
                case Updater.UpdateError.FileNotFound:
                    MessageBox.Show("File Not Found.", this.Text, MessageBoxButtons.OK);
                    break;
                case Updater.UpdateError.GenericException:
                    MessageBox.Show("Error: " + additional, this.Text, MessageBoxButtons.OK);
                    break;
                case Updater.UpdateError.None:
                    MessageBox.Show("Updating successful.", this.Text, MessageBoxButtons.OK);
                    resetTxtBrowseFw();
                    resetProgressBar();
                    break;
                default:
                    MessageBox.Show("Error not handled.", this.Text, MessageBoxButtons.OK);
                    break;
            }
            // A Downgrade result is only a warning and the upgrade goes on, so the handlers and
            // the updater are kept until a later result arrives.
            if (error != Updater.UpdateError.Downgrade)
            {
                // coreObj is null when the communication was closed during the upgrade
                if (coreObj != null)
                    coreObj.OnProgressStepsSending -= new Core.OnProgressStepsSendingEventHandler(coreObj_OnProgressStepsSending);
                upd.OnBINUpgradeResult -= new Updater.OnBINUpgradeResultEventHandler(upd_OnBINUpgradeResult);
                // The form drops its reference once the updater has given its last result, so the
                // next upgrade click builds a fresh Updater instead of closing this one.
                upd = null;
            }
        }

        void coreObj_OnProgressStepsSending(int actualStep, int totalSteps)
        {
            // Progress is reported from the sending side, so the bar update is marshalled to the
            // UI thread before touching controls; posted, so a close of the communication, which
            // waits for the sending side, does not wait on the UI thread in turn.
            this.BeginInvoke((MethodInvoker)delegate { updateProgressBar(actualStep, totalSteps); });
        }

        /// <summary>
        /// Scales the step to the bar's range with integer arithmetic: step 3 of 8 with Maximum 100
        /// gives 300 / 8 = 37. A totalSteps of 0 raises a DivideByZeroException.
        /// </summary>
        private void updateProgressBar(int actualStep, int totalSteps)
        {
            progrBarFW.Value = actualStep * progrBarFW.Maximum / totalSteps;
            lblActualStep.Text = actualStep + " / " + totalSteps;
        }

        private void resetTxtBrowseFw()
        {
            txtBrowseFW.Text = String.Empty;
        }

        /// <summary>
        /// Puts the bar back to empty and the step label to "0 / 0".
        /// </summary>
        private void resetProgressBar()
        {
            progrBarFW.Value = 0;
            lblActualStep.Text = 0 + " / " + 0;
        }

        /// <summary>
        /// Reads the device identification. The path and progress are cleared before the
        /// communication check, so they reset even when no link is open. A previous
        /// DeviceInformation is detached and closed before a new one is created and started.
        /// </summary>
        private void btnDevIdent_Click(object sender, EventArgs e)
        {
            resetTxtBrowseFw();
            resetProgressBar();
            if (coreObj == null)
            {
                showMessageNotStartedCommunication();
                return;
            }
            try
            {
                if (dev != null)
                {
                    dev.OnDeviceInformationResult -= new DeviceInformation.OnDeviceInformationResultEventHandler(dev_OnDeviceInformationResult);
                    dev.Close();
                }
                dev = new Nit.Pelsario.UpdateLib.DeviceInformation();
                dev.OnDeviceInformationResult += new DeviceInformation.OnDeviceInformationResultEventHandler(dev_OnDeviceInformationResult);
                dev.Identification();

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Validates the device against the firmware description in the selected configuration
        /// file. Only the progress bar is reset, because the path is needed here. The parsed model,
        /// version/release/build triple, state and nocheck flag form the ValidationInfo passed to a
        /// fresh DeviceInformation.
        /// </summary>
        private void btnDevValid_Click(object sender, EventArgs e)
        {
            resetProgressBar();
            if (coreObj == null)
            {
                showMessageNotStartedCommunication();
                return;
            }
            try
            {
                String firmwarePath = txtBrowseFW.Text;
                if (String.IsNullOrEmpty(firmwarePath))
                {
                    MessageBox.Show("Select the configuration file.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    txtBrowseFW.Focus();
                    return;
                }

                FWValidation fwv = Common.parseXMLValidation(firmwarePath);

                if (dev != null)
                {
                    dev.OnDeviceInformationResult -= new DeviceInformation.OnDeviceInformationResultEventHandler(dev_OnDeviceInformationResult);
                    dev.Close();
                }
                dev = new Nit.Pelsario.UpdateLib.DeviceInformation();
                dev.OnDeviceInformationResult += new DeviceInformation.OnDeviceInformationResultEventHandler(dev_OnDeviceInformationResult);
                // VVRRBB groups version, release and build into the one value the validation
                // compares against.
                ValidationInfo valInfo = new ValidationInfo(
                    fwv.firmware.objModel,
                    new VVRRBB(fwv.firmware.FWversion, fwv.firmware.FWrelease, fwv.firmware.FWbuild),
                    fwv.firmware.state,
                    fwv.validation.nocheck
                    );
                dev.Validation(valInfo);

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Shows the outcome of an identification or a validation, then detaches the handler and
        /// drops the DeviceInformation so the next click starts afresh.
        /// </summary>
        void dev_OnDeviceInformationResult(DevInfoData devInfo, ValidationResult vr, string additional)
        {
            switch (vr.Error)
            {
                case DeviceInformation.DeviceError.None:
                    String text = "Device Identification completed: \n" + writeDevInfoData(devInfo);
                    // After a plain identification the validation state stays None, so only the
                    // device data is shown; a validation run appends its result.
                    if (vr.IsValid != ValidationResult.Validation.None)
                    {
                        text += writeValidationResult(vr);
                    }
                    MessageBox.Show(text, this.Text, MessageBoxButtons.OK);
                    break;
                case DeviceInformation.DeviceError.NotCompleted:
                    MessageBox.Show("Error: Incomplete Session.", this.Text, MessageBoxButtons.OK);
                    break;
                case DeviceInformation.DeviceError.ConnectionFailed:
                    MessageBox.Show("Error: Connection Failed.", this.Text, MessageBoxButtons.OK);
                    break;
                // The three validation failures still show the device data that was read, followed
                // by the failed check.
                case DeviceInformation.DeviceError.FWVersionValidationFailed:
                    MessageBox.Show("Device Identification completed: \n" + writeDevInfoData(devInfo) + "\n\nError: Device Firmware Version validation failed.", this.Text, MessageBoxButtons.OK);
                    break;
                case DeviceInformation.DeviceError.StateValidationFailed:
                    MessageBox.Show("Device Identification completed: \n" + writeDevInfoData(devInfo) + "\n\nError: Device State validation failed.", this.Text, MessageBoxButtons.OK);
                    break;
                case DeviceInformation.DeviceError.ModelValidationFailed:
                    MessageBox.Show("Device Identification completed: \n" + writeDevInfoData(devInfo) + "\n\nError: Device Object Model validation failed.", this.Text, MessageBoxButtons.OK);
                    break;
                // Error codes not listed in the switch show no message, but the cleanup below
                // still runs.
                case DeviceInformation.DeviceError.GenericException:
                    MessageBox.Show("Error: " + additional, this.Text, MessageBoxButtons.OK);
                    break;
            }

            // The null test covers the case where the field was already cleared before this event
            // arrived.
            if (dev != null)
            {
                dev.OnDeviceInformationResult -= new DeviceInformation.OnDeviceInformationResultEventHandler(dev_OnDeviceInformationResult);
            }
            dev = null;
        }
        #endregion
    }
}
