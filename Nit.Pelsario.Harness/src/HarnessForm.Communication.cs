/*
 * Opens and closes a communication core for the form, routes the core's events back onto the
 * window, and wires the buttons that send protocol messages. Every open path works the same way:
 * it closes any earlier core, gets a new one from CoreFactory, subscribes handlers, configures it
 * from XML and opens the port, then closes again if that fails. A non-null coreObj is the shared
 * sign that communication is open: button handlers refuse to send without it, and the tab switch
 * is refused while it exists. Received EXECUTE frames whose first FC byte is 1 (ack) or 0 (nack)
 * drive the chained sending of blocked and NFZ frames through the counters that
 * resetBlockedMessage clears. Whether the harness or the simulator controls are read depends on
 * the form caption.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Reflection;
using System.Text.RegularExpressions;

using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.UpdateLib;
using Nit.Pelsario.MultimediaHelper;
using Message = Nit.Pelsario.Comm.Command.Message;

namespace Nit.Pelsario.Harness
{
    public partial class HarnessForm : Form
	{
		/// <summary>
		/// It opens the communication for the harness
		/// </summary> 
		private bool openSerialHarness()
		{
			// The action is passed to the result and exception reporting below, and it is set back
			// to None before the method returns, whichever path is taken.
			this.action = StartingAction.OpenConnection;
			
			bool result = false;

			//It forces Serial close
			this.closeSerial();

			// closeSerial has just set coreObj to null if it was set, so the factory call below
			// runs on every open. Handlers attached to an earlier core were removed first, so the
			// += lines do not stack duplicate subscriptions.
			try
			{
				if (this.coreObj == null)
					this.coreObj = CoreFactory.GetCore();

				// Only the received and error events are subscribed here. The sent and blocked-end
				// events that openSerial(ComboBox) wires are not, so this path gets no automatic
				// ack on send and no retry handling.
				this.coreObj.OnDataReceived += new Core.OnDataReceivedEventHandler(coreObj_OnDataReceived);
				this.coreObj.OnError += new Core.OnErrorEventHandler(coreObj_OnError);

				// The configuration comes from the current xmlScript and must be applied before
				// Open.
				this.coreObj.SetupConfiguration(this.xmlScript);
				
				string portName = string.Empty;

				// The port name is always empty on this path and is passed to Open as it is.
				result = this.coreObj.Open(portName, this.isLogActive);
				// The logged line reads like "<caption> open communication <port> result: False".
				// With the empty port name there are two spaces before "result".
				this.createOpenComunicationResult(string.Format("{0} {1} {2} {3}: {4}", HarnessForm.CAPTION_HARNESS, "open communication", portName, "result", result), this.action);
				
				//If it is unable to open serial, this.ISOpen value is false
				if (!result)
					this.closeSerial();
			}
			catch (Exception ex)
			{
				// After an exception result stays false, the send button is re-enabled and the
				// core is torn down.
				this.showExceptionMessageBoxDialog(ex.Message, this.action);
				this.EnableSendMessage(true);
				// A configuration or port that fails leaves no core behind, so the next open is not
				// refused as already open.
				this.closeSerial();
			}

			this.action = StartingAction.None;

			return result;
		}

		/// <summary>
		/// It open the communication for the harness or device simulator
		/// </summary> 
		private bool openSerial(ComboBox cmb)
		{
			this.action = StartingAction.OpenConnection;

			bool result = false;

			//It forces Serial close
			this.closeSerial();
			
			try
			{
				if (this.coreObj == null)
					this.coreObj = CoreFactory.GetCore();

				this.coreObj.OnDataReceived += new Core.OnDataReceivedEventHandler(coreObj_OnDataReceived);
				this.coreObj.OnError += new Core.OnErrorEventHandler(coreObj_OnError);
				this.coreObj.OnDataSended += new Core.OnDataSendedEventHandler(coreObj_OnDataSended);
                this.coreObj.OnBlockedMessagesEndSending += new Core.OnBlockedMessagesEndSendingEventHandler(coreObj_OnBlockedMessagesEndSending);

				this.coreObj.SetupConfiguration(this.xmlScript);

				// With no item selected the port name is empty. Otherwise it is the item's text,
				// such as the entry chosen in cmbPortHC.
				string portName = cmb.SelectedItem != null ? cmb.SelectedItem.ToString() : string.Empty;

				result = this.coreObj.Open(portName, this.isLogActive);
				// This path uses the current caption, so the log tells harness from simulator.
				this.createOpenComunicationResult(string.Format("{0} {1} {2} {3}: {4}", this.Text, "open communication", portName, "result", result), this.action);
				
				//If it is unable to open serial, this.ISOpen value is false
				if (!result)
					this.closeSerial();
			}
			catch (Exception ex)
			{
				// Unlike the other two open paths, this catch does not re-enable the send button.
				this.showExceptionMessageBoxDialog(ex.Message, this.action);
				// A configuration or port that fails leaves no core behind, so the next open is not
				// refused as already open.
				this.closeSerial();
			}

			this.action = StartingAction.None;

			return result;
		}

        /// <summary>
        /// The core raises this when a run of blocked messages ends. The box appears only when
        /// MessageChk is checked and reads, for example, "Blocked messages sending has terminated
        /// with 'True' response".
        /// </summary>
        private void coreObj_OnBlockedMessagesEndSending(bool ok)
        {
            if (MessageChk.Checked)
                MessageBox.Show(string.Format("{0} '{1}' {2}", "Blocked messages sending has terminated with",
																	ok.ToString(),
																	"response"), 
                                this.Text, 
								MessageBoxButtons.OK, 
								MessageBoxIcon.Information);
        }

		/// <summary>
		/// Runs on the core's sending thread, so every form access inside goes through Invoke or
		/// BeginInvoke. In a running session an automatic ack is sent only when the current command has no retries or
		/// no result received yet.
		/// </summary>
		private void coreObj_OnDataSended(object messageSended)
		{
			// The session branch uses Invoke, so the sending thread waits until the sent message
			// is logged and any automatic ack has been issued.
			if (sc != null && sc.SessionInExecution)
			{
				this.Invoke((MethodInvoker)delegate
				{
					this.createSendedMessage(messageSended);
					if (sc.CurrentCommand.RetryCount == 0 || sc.CurrentCommand.ResultReceived == false)
						sendAutomaticAck();
					else
						return;
				});
			}
			else
			{
				// BeginInvoke: the sender goes on, so a close that waits for it does not hang.
				this.BeginInvoke((MethodInvoker)delegate
				{
					//If message send is a message original and retry > 0, disabled button
					if (this.Text == HarnessForm.CAPTION_HARNESS)
					{
						// isFirstRetry is set by validateRetry only when the retry count is above
						// 0. The first send after that just clears it. Each later send with retry
						// on is taken as a retry and calls sendNFZMessage(0), and the return skips
						// the simulator check.
						if (chkRetryCmdHC.Checked && !string.IsNullOrEmpty(txtRetryHC.Text) && Convert.ToInt16(txtRetryHC.Text) > 0)
						{
							if (isFirstRetry)
								this.isFirstRetry = false;
							else
							{
								this.sendNFZMessage(0);
								return;
							}
						}
					}

					if (this.Text == HarnessForm.CAPTION_SIMULATOR)
					{
						// The simulator branch tests the count before the checkbox, but it reaches
						// the same outcome as the harness branch: the first send clears the flag
						// and later sends call sendNFZMessage(0).
						if (!string.IsNullOrEmpty(txtRetryHS.Text) && Convert.ToInt16(txtRetryHS.Text) > 0)
						{
							if (chkRetryCmdHS.Checked)
							{
								if (isFirstRetry)
									this.isFirstRetry = false;
								else
								{
									this.sendNFZMessage(0);
								}
							}
						}
					} 
				});
			}
		}

		/// <summary>
		/// This variant takes its configuration from the caller and stores it in xmlScript, so
		/// later opens through openSerial(ComboBox) or openSerialHarness use the same XML. It does
		/// not subscribe OnBlockedMessagesEndSending.
		/// </summary>
		private bool openSerial(string xmlConfigurationIn, ComboBox cmb)
		{
			this.action = StartingAction.OpenConnection;

			bool result = false;

			//It forces Serial close
			this.closeSerial();

			try
			{
				if (this.coreObj == null)
					this.coreObj = CoreFactory.GetCore();

				this.coreObj.OnDataReceived += new Core.OnDataReceivedEventHandler(coreObj_OnDataReceived);
				this.coreObj.OnError += new Core.OnErrorEventHandler(coreObj_OnError);
				this.coreObj.OnDataSended += new Core.OnDataSendedEventHandler(coreObj_OnDataSended);
				this.coreObj.SetupConfiguration(xmlConfigurationIn);
				this.xmlScript = xmlConfigurationIn; //per scelte di vario tipo..

				string portName = cmb.SelectedItem != null ? cmb.SelectedItem.ToString() : string.Empty;

				result = this.coreObj.Open(portName, this.isLogActive);
				this.createOpenComunicationResult(string.Format("{0} {1} {2} {3}: {4}", this.Text, "open communication", portName, "result", result), this.action);

				//If it is unable to open serial, this.ISOpen value is false
				if (!result)
					this.closeSerial();
			}
			catch (Exception ex)
			{
				this.showExceptionMessageBoxDialog(ex.Message, this.action);
				this.EnableSendMessage(true);
				// A configuration or port that fails leaves no core behind, so the next open is not
				// refused as already open.
				this.closeSerial();
			}

			this.action = StartingAction.None;

			return result;
		}

		/// <summary>
		/// Both branches re-enable sending and clear the blocked and NFZ state through Invoke.
		/// isNfzBlockActive is read before resetBlockedMessage clears it. During an NFZ block the
		/// failure box is shown before the reset; otherwise it is shown after.
		/// </summary>
		private void coreObj_OnError(Core.Error error)
		{
			if (this.isNfzBlockActive)
            {
                // Enum.Format with "G" prints the error's enum name, or its number when no name
                // matches.
                MessageBox.Show(string.Format("{0}.\n{1}: {2}", "The NFZ sending failed",
																"Communication exception type",
																Enum.Format(typeof(Core.Error), error, "G")),
																this.Text,
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Error);

				this.Invoke(new MethodInvoker(() => { this.EnableSendMessage(true); }));

				this.Invoke(new MethodInvoker(() => { this.resetBlockedMessage(); }));
            }
			else
			{
				this.Invoke(new MethodInvoker(() => { this.EnableSendMessage(true); }));

				this.Invoke(new MethodInvoker(() => { this.resetBlockedMessage(); }));

				MessageBox.Show(string.Format("{0}: {1}", "Communication exception type",
															Enum.Format(typeof(Core.Error), error, "G")),
															this.Text,
															MessageBoxButtons.OK,
															MessageBoxIcon.Error);
			}
		}

		/// <summary>
		/// The payload is cast straight to Message. Its FieldFT byte chooses the branch, and each
		/// branch records the matching action before showing the frame.
		/// </summary>
		private void coreObj_OnDataReceived(Object messageReceived)
		{
			Message msg = (Message)messageReceived;

			switch ((Message.Type)msg.FieldFT)
			{
				case Message.Type.ASK:
					{	
						this.action = StartingAction.Ask;
						this.showAskCommand(messageReceived);
					}
					break;

				case Message.Type.RESPONSE:
					{
						this.action = StartingAction.Response;

						this.showResponseCommand(messageReceived);
					}
					break;

				case Message.Type.EXECUTE:
					{
						this.action = StartingAction.Execute;
                        // This gives ExecuteAck for a first FC byte of 1, ExecuteNack for 0, and
                        // None for any other value. None is shown like an ordinary execute
                        // command.
                        StartingAction toReturn = this.isReturnAckOrNack(msg);

                        if (toReturn == StartingAction.ExecuteAck)
                        {
                            // During an NFZ block, acks are not added to the display. They still
                            // advance the chain below.
                            if (!isNfzBlockActive)
                                this.showExecuteCommand(messageReceived);

							this.Invoke(new MethodInvoker(() => { EnableSendMessage(true); }));

                            // Each ack uses up one expected blocked frame and sends the next one.
                            // numBlockToSend at its reset value of -2 selects the plain
                            // blocked-frame sender; any other value selects the NFZ one.
                            if (this.ackNackBlockedFrames > 0)
                            {
                                this.Invoke(new MethodInvoker(() => { this.decrementackNackBlockedFrames(); }));

                                if (this.numBlockToSend != -2)
                                    this.Invoke(new MethodInvoker(() => { this.sendBlockedNFZFrames(); }));
                                else
                                    this.Invoke(new MethodInvoker(() => { this.sendBlockedFrames(); }));
                            }
                            // ackNackBlockedFrames is read after the synchronous Invoke calls
                            // above. A decrement to zero in this same call can therefore also
                            // start the next NFZ message. For example, counters of 1 and 2 drop to
                            // 0 and 1, and both sends happen.
                            if (this.NFZmessagesCount > 0 && this.ackNackBlockedFrames == 0)
                            {
								this.Invoke(new MethodInvoker(() => { this.decrementNFZmessagesCount(); }));
                                if (this.Text == HarnessForm.CAPTION_HARNESS)
									this.Invoke(new MethodInvoker(() => { this.sendNFZMessage(Convert.ToInt32(this.txtSendMaxByteHC.Text)); }));
                                else if (this.Text == HarnessForm.CAPTION_SIMULATOR)
									this.Invoke(new MethodInvoker(() => { this.sendNFZMessage(Convert.ToInt32(this.txtSendMaxByteHS.Text)); }));
                            }
                        }
                        else if (toReturn == StartingAction.ExecuteNack)
                        {
                            // A nack is always shown. If a blocked run is pending, the blocked
                            // message, the frame count, the NFZ count and the NFZ flag are
                            // cleared, which stops the chain. numBlockToSend is left as it is.
                            this.showExecuteCommand(messageReceived);
							this.Invoke(new MethodInvoker(() => { this.EnableSendMessage(true); }));
                            if (this.ackNackBlockedFrames > 0)
                            {
                                this.ackNackBlockedFrames = 0;
                                this.blockedMessage = null;
                                this.NFZmessagesCount = 0;
                                this.isNfzBlockActive = false;
                            }
                        }
						else
						    this.showExecuteCommand(messageReceived);
					}

					break;

				default:
					this.action = StartingAction.UnknownCommand;
					
					this.showUnknowCommand(messageReceived);
					break;
			}

			// Every received frame, whatever its type, is then checked for an automatic ack.
			this.isAutomaticAckRequest(msg);
		}

		/// <summary>
		/// Returns the parsed max-byte value for the current caption. It returns -1 when the box is
		/// empty, when the text is not an integer (after a warning box), or when the caption is
		/// neither harness nor simulator. For example, "250" gives 250 and "abc" gives -1.
		/// </summary>
		private int getMaxDimMessage()
		{
			int dimMaxMessage = -1;
			
			if (this.Text == HarnessForm.CAPTION_HARNESS)
			{
				if (!string.IsNullOrEmpty(this.txtSendMaxByteHC.Text))
				{
					if (!int.TryParse(this.txtSendMaxByteHC.Text, out dimMaxMessage) )
					{
						MessageBox.Show("The value must be a number", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);

						return -1;
					}
				} 

				return dimMaxMessage;
			}
			else if (this.Text == HarnessForm.CAPTION_SIMULATOR)
			{
				if (!string.IsNullOrEmpty(this.txtSendMaxByteHS.Text))
				{
					if (!int.TryParse(this.txtSendMaxByteHS.Text, out dimMaxMessage))
					{
						MessageBox.Show("The value must be a number", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);

						return -1;
					}
				}

				return dimMaxMessage;
			}

			return -1;
		}

		/// <summary>
		/// With retry checked, an empty box is set to "0" and 0 is returned, and a number is
		/// written back normalised, so "007" becomes "7" and 7 is returned. When retry is unchecked
		/// or the text is not a number, the box is reset to "0" and -1 is returned. Only the
		/// simulator branch also clears isFirstRetry.
		/// </summary>
		private int getNumberOfRetry()
		{
			int retry = -1;
			if (this.Text == HarnessForm.CAPTION_HARNESS)
			{
				if (this.chkRetryCmdHC.Checked)
				{
					if (string.IsNullOrEmpty(this.txtRetryHC.Text))
					{
						this.txtRetryHC.Text = "0";
						return 0;
					}
					else
						if (int.TryParse(this.txtRetryHC.Text, out retry))
						{
							this.txtRetryHC.Text = retry.ToString();
							return retry;							
						}
				}

				this.txtRetryHC.Text = "0";
			}
			else 
			 if (this.Text == HarnessForm.CAPTION_SIMULATOR)
			 {
				 if (this.chkRetryCmdHS.Checked)
				 {
					 if (string.IsNullOrEmpty(this.txtRetryHS.Text))
					 {
						 this.txtRetryHS.Text = "0";
						 return 0;
					 }
					 else
						 if (int.TryParse(this.txtRetryHS.Text, out retry))
						 {
							 this.txtRetryHS.Text = retry.ToString();
							 return retry;
						 }
				 }

				 this.txtRetryHS.Text = "0";

				 this.isFirstRetry = false;
			 }

			return -1;
		}

		/// <summary>
		///  It enables or not the parameter send_retry
		/// </summary>
		private void validateRetry()
		{
			// Copies the current caption's retry box into coreObj.SendRetryCount and arms
			// isFirstRetry only for a count above 0, which the sent handler uses to let the first
			// send pass. A negative entry such as "-3" is passed to the core as it is and leaves
			// the flag false.
			int retry = 0;
			this.isFirstRetry = false;

			// With no core there is nothing to configure, and the flag stays cleared.
			if (this.coreObj == null)
			{
				this.isFirstRetry = false;
				return;
			}

			// the count the box shows: 0 unless a checked Retry gives one below
			this.coreObj.SendRetryCount = 0;

			if (this.Text == HarnessForm.CAPTION_HARNESS)
			{
				if (this.chkRetryCmdHC.Checked)
				{
					if (string.IsNullOrEmpty(this.txtRetryHC.Text))
					{
						this.txtRetryHC.Text = "0";
						this.coreObj.SendRetryCount = 0;
						this.isFirstRetry = false;
						return;
					}
					else
						if (int.TryParse(this.txtRetryHC.Text, out retry))
						{
							this.txtRetryHC.Text = retry.ToString();
							this.coreObj.SendRetryCount = retry;
							if (retry > 0)
								this.isFirstRetry = true;

							return;
						}
				}

				this.txtRetryHC.Text = "0";
				this.isFirstRetry = false;
			}
			else
				if (this.Text == HarnessForm.CAPTION_SIMULATOR)
				{
					if (this.chkRetryCmdHS.Checked)
					{
						if (string.IsNullOrEmpty(this.txtRetryHS.Text))
						{
							this.txtRetryHS.Text = "0";
							this.coreObj.SendRetryCount = 0;
							this.isFirstRetry = false;
							return;
						}
						else
							if (int.TryParse(this.txtRetryHS.Text, out retry))
							{
								this.txtRetryHS.Text = retry.ToString();
								this.coreObj.SendRetryCount = retry;

								if (retry > 0)
									this.isFirstRetry = true;

								return;
							}
					}
					this.txtRetryHS.Text = "0";
					this.isFirstRetry = false;
				}
		}

		/// <summary>
		/// The caller-facing entry point. It returns at once when communication is not open.
		/// </summary>
		private void setRetrySendMessage()
		{
			if (this.coreObj == null)
				return;

			this.validateRetry();
		}

        /// <summary>
        /// It resets the value of the blocked message variable and resets the starting action
        /// </summary>
        private void resetBlockedMessage()
        {
            // -2 is the value that makes the ack path use sendBlockedFrames rather than
            // sendBlockedNFZFrames.
            this.blockedMessage = null;
            this.ackNackBlockedFrames = 0;
            this.NFZmessagesCount = 0;
            this.isNfzBlockActive = false;
            this.numBlockToSend = -2;
        }

        private void EnableSendMessage(bool enable)
        {
            // The flag is stored for either caption, but a button is toggled only when the caption
            // is harness or simulator.
            this.enableSendMessage = enable;

            if (this.Text == HarnessForm.CAPTION_HARNESS)
                this.btnSendMessageHC.Enabled = enable;
            else if (this.Text == HarnessForm.CAPTION_SIMULATOR)
                this.btnSendMessageHS.Enabled = enable;
        }

        private void decrementackNackBlockedFrames()
        {
            this.ackNackBlockedFrames--;
        }

        private void decrementNFZmessagesCount()
        {
            this.NFZmessagesCount--;
        }

        /// <summary>
        /// Only EXECUTE frames can give ExecuteAck or ExecuteNack; every other frame type gives
        /// None.
        /// </summary>
        private StartingAction isReturnAckOrNack(Message msg)
        {
            StartingAction toReturn = StartingAction.None;
            Message.Type frameType = (Message.Type)msg.FieldFT;
			
            if (frameType == Message.Type.EXECUTE)
            {
                if (msg.FieldFC[0] == 0)
                    toReturn = StartingAction.ExecuteNack;
                else if (msg.FieldFC[0] == 1)
                    toReturn = StartingAction.ExecuteAck;
            }

			return toReturn;
        }

		/// <summary>
		/// Works only when the current caption's automatic-ack box is checked. It sends an ack for
		/// ASK and RESPONSE frames, and for EXECUTE frames whose first FC byte is neither 0 nor 1,
		/// because those two values are themselves ack and nack. The returned value is false in
		/// every path.
		/// </summary>
		public bool isAutomaticAckRequest(Message msg)
		{
			bool result = false;
			bool isChecked = false;
			
			if (this.Text == HarnessForm.CAPTION_HARNESS && this.chkAutomaticAck.Checked)
				isChecked = true;
			else if (this.Text == HarnessForm.CAPTION_SIMULATOR && this.chkAutomaticAckHS.Checked)
				isChecked = true;

			if (isChecked)
			{
				Message.Type frameType = (Message.Type)msg.FieldFT;
				if (frameType == Message.Type.ASK || frameType == Message.Type.RESPONSE)
				{
					this.sendAutomaticAck();
				}
				else if (frameType == Message.Type.EXECUTE)
				{
					if (msg.FieldFC[0] != 0 && msg.FieldFC[0] != 1)
						this.sendAutomaticAck();
				}
			}

			return result;
		}

		private bool openSerialSimulator()
		{
			bool result = false;

			return result;
		}

		/// <summary>
		/// It forces the close at the Serial port.
		/// </summary> 
		private bool closeSerial()
		{
			// Returns true when no core exists. Otherwise it returns the result of the core's
			// Close.
			bool result = true;

			if (this.coreObj != null)
			{
				// Removing with a new delegate works because delegates compare by target and
				// method, so each handler added by an open path is removed here.
				this.coreObj.OnDataReceived -= new Core.OnDataReceivedEventHandler(coreObj_OnDataReceived);
				this.coreObj.OnError -= new Core.OnErrorEventHandler(coreObj_OnError);
				this.coreObj.OnDataSended -= new Core.OnDataSendedEventHandler(coreObj_OnDataSended);
				this.coreObj.OnBlockedMessagesEndSending -= new Core.OnBlockedMessagesEndSendingEventHandler(coreObj_OnBlockedMessagesEndSending);

				// The multimedia helper is closed and dropped only while a core exists, and its
				// NFZ end event is unsubscribed first.
				if (this.mh != null)
				{
					this.mh.OnNFZBlockedMessagesEndSending -= new MultimediaHelper.Graphics.OnNFZBlockedMessagesEndSendingEventHandler(mh_OnNFZBlockedMessagesEndSending);
					this.mh.Close();
					this.mh = null;
				}


				// coreObj becomes null even when Close returns false, so buttons treat
				// communication as closed after any close attempt that does not throw.
				result = this.coreObj.Close();
				this.coreObj = null;

				if (this.sc != null)
				{
					// The session controller's events are handled with false only after the core
					// reference has been dropped.
					this.initSessionControllerEvent(false);
				}
			}
			return result;
		}

		/// <summary>
		/// It clears the lists and the properties grid
		/// </summary> 
		private void clearLists()
		{
			// The command list may be null; the flow list view is always cleared.
			if(this.listCommands != null)
				this.listCommands.Clear();

			if (propGridInfo.SelectedObject != null)
				propGridInfo.SelectedObject = null;

			this.listViewComunicationFlow.Items.Clear();
		}

		/// <summary>
		/// It forces the close at the Serial port.
		/// </summary> 
		private void closeCommunication() 
		{
			// On success only the close result is logged. If closing throws, the error is shown
			// and the send button and blocked-message state are reset as well.
			this.action = StartingAction.CloseConnection;

			try
			{
				bool result = this.closeSerial();

				this.createOpenComunicationResult(string.Format("{0} {1}: {2}", this.Text,
																				"close communication result", 
																				result), 
																				this.action);
			}
			
			catch (Exception ex)
			{
				this.showExceptionMessageBoxDialog(ex.Message, this.action);
                this.EnableSendMessage(true);
                this.resetBlockedMessage();
			}

			this.action = StartingAction.None;
		}

		/// <summary>
		/// Spaces are removed before matching, so "0A 1f" is tested as "0A1f" and matches, while
		/// "0G" does not. The * quantifier also accepts an empty string. Other whitespace such as
		/// tabs is not removed and makes the match fail.
		/// </summary>
		public bool isValidHexDigit(string inputText)
		{
			string pattern = @"^[A-Fa-f0-9]*$";
			string stringToAnalyze = inputText.Replace(" ", "");

			Regex reg = new Regex(pattern);
			return reg.IsMatch(stringToAnalyze);
		}

		/// <summary>
		/// Switching tabs is refused while a core exists, because the caption set here decides
		/// which controls every handler reads.
		/// </summary>
		private void tabCntrHS_Selecting(object sender, TabControlCancelEventArgs e)
		{
			if (coreObj != null)
			{
				e.Cancel = true;
				return;
			}

			// Each tab sets the caption, the radio button, which panel is enabled, and the script
			// path taken from that tab's file box.
			if (e.TabPage.Name == "tabpgHarnessClient")
			{
				this.Text = HarnessForm.CAPTION_HARNESS;
				rdoHarness.Checked = true;
				pnlCH.Enabled = true;
				this.pnlSimulatorH.Enabled = false;
				fileScriptPath = txtXmlFileNameHC.Text;
			}
			else if (e.TabPage.Name == "tabpgDeviceSimulator")
			{
				this.Text = HarnessForm.CAPTION_SIMULATOR;
				rdoSimulator.Checked = true;
				pnlSimulatorH.Enabled = true;
				pnlCH.Enabled = false;
				fileScriptPath = txtXmlFileNameHS.Text;
			}
		}

		private void btnAskModObj_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createAskModObj();
		}

		private void HarnessForm_Load(object sender, EventArgs e)
		{
			// The form starts in harness mode until a tab switch changes the caption.
			this.Text = HarnessForm.CAPTION_HARNESS;

			VersionLbl.Text = "Harness version: " + Application.ProductVersion.ToString();

			lblLog.Visible = this.isLogActive;

            cmbPortHC.DataSource = Common.GetAviableSerialPort();
            cmbPortHS.DataSource = Common.GetAviableSerialPort();

			//Load default scriptFile
			if (File.Exists(HarnessForm.DefaultXMLFilePath))
				this.xmlScript = Common.XmlStringFromFile(DefaultXMLFilePath);

			// The out dictionaries filled here are what setObject looks up and clones when a
			// command is selected.
			lstboxCommandsHC.DataSource = CommonForCommands.GetListHarnessCommands(out commandsHMessage,
																				out commandsHIconsMessage,
																				out commandsHAudioMessage,
																				out commandsHFontMessage,
                                                                                out commandsHTextualMessage);


			lstboxCommandsHS.DataSource = CommonForCommands.GetListSimulatorCommands(out commandsSMessage, true, true);
		}

		private void btnSendACK_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createSendAck();
		}


		private void listViewComunicationFlow_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
		{
			// Only a newly selected row with non-empty text updates the grid. The grid shows the
			// row's Tag object.
			if (e.IsSelected)
			{
				if (!string.IsNullOrEmpty(e.Item.Text))
				{
					propGridInfo.SelectedObject = null;
					// Each row keeps the object it was logged for.
					propGridInfo.SelectedObject = e.Item.Tag;
				}
			}
		}

		private void btnOpenHarnessCom_Click(object sender, EventArgs e)
		{

		}

		private void HarnessForm_FormClosing(object sender, FormClosingEventArgs e)
		{
			// The core is closed before the lists are cleared, so its handlers are detached first.
			this.closeSerial();
			this.clearLists();
		}

		private void btnTryConnection_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createTryConnection();
		}

		private void selectFirstComboItem(ComboBox cmb)
		{
			// An empty combo is left untouched.
			if (cmb.Items.Count > 0)
				cmb.SelectedIndex = 0;
		}

		private void btnSendACKSimulator_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createSendAck();
		}

		private void btnSendRespObjModel_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespModObj();
		}

		private void btnOpenSimulatorCon_Click(object sender, EventArgs e)
		{ }

		private void btnAskFwVersion_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createAskFwVersion();
		}

		private void btnAskHwVersion_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createAskHWVersion();
		}

		private void cmbDeviceH_SelectedValueChanged(object sender, EventArgs e)
		{
		}

		private void btnSendNackSimulator_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createSendNack();
		}

		private void btnSendRespFwVersion_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespFwVersion();
		}

		private void btnSendRespHwVersion_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespHwVersion();
		}

		private void btnAskBuffer_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createASKBuffer();
			
		}

		private void btnAskLangGroup_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createASKLangGroup();
		}

		private void btnSendRespBuffer_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespBuffer();
		}

		private void btnSendRespLangGroup_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespLangGroup();
		}

		private void btnSendRespHwVersion4_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespHwVersionEx();
		}

		private void btnSendRespFwVersion4_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createRespFwVersionEx();
		}

		private void btnSendGeneralCmdH_Click(object sender, EventArgs e)
		{
		}

		private void txtCmdGeneral_Validating(object sender, System.ComponentModel.CancelEventArgs e)
		{
			string inStr = ((TextBox)sender).Text;
			// An empty box passes. Invalid hex cancels validation, which keeps focus in the box
			// with its text selected.
			if (string.IsNullOrEmpty(inStr))
				return;
			if (!isValidHexDigit(inStr))
			{
				MessageBox.Show(string.Format("{0} {1}", inStr, "is not a valid hexadecimal value"), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				((TextBox)sender).SelectAll();
				e.Cancel = true;
			}
		}

		private void btnSendGeneralCmdS_Click(object sender, EventArgs e)
		{ }

		private void btnSendNACK_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.createSendNack();
		}

		private void btnClearListObject_Click(object sender, EventArgs e)
		{
			this.clearLists();
		}

		private void btnCloseCommunicationH_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.closeCommunication();
		}

		private void btnCloseCommunicationS_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
				this.closeCommunication();
		}

		/// <summary>
		/// Only one core may exist at a time. A successful harness open also disables the simulator
		/// panel.
		/// </summary>
		private void btnOpenCommHC_Click(object sender, EventArgs e)
		{
			if (this.coreObj != null)
			{
                MessageBox.Show(string.Format("{0}.", "Communication has already open"), HarnessForm.CAPTION_HARNESS, MessageBoxButtons.OK, MessageBoxIcon.Warning);				
			}
			else
				if (!this.openSerial(this.cmbPortHC))
				{
                    MessageBox.Show(string.Format("{0}.", "Communication failed"), HarnessForm.CAPTION_HARNESS, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
				else
				{
					this.pnlSimulatorH.Enabled = false;
				}
		}

		private void btnSearchFile_Click(object sender, EventArgs e)
		{
			string filter = @"PELSARIO files (*.PELSARIO)|*.PELSARIO";

			// fileScriptPath is overwritten before the empty check, so a cancelled dialog leaves
			// it empty and the caption's box unchanged.
			fileScriptPath = openFileDialogWindow(filter);

			if (string.IsNullOrEmpty(fileScriptPath))
				return;

			if (this.Text == HarnessForm.CAPTION_HARNESS)
				txtXmlFileNameHC.Text = fileScriptPath;
			else
				if (this.Text == HarnessForm.CAPTION_SIMULATOR)
					txtXmlFileNameHS.Text = fileScriptPath;

			// The same file is read twice, once as the script and once as the session XML.
			xmlScript = Common.XmlStringFromFile(fileScriptPath);
			xmlSessions = Common.XmlStringFromFile(fileScriptPath);
		}

		/// <summary>
		/// Unlike the harness and simulator close buttons, this one also re-enables sending and
		/// clears the blocked state after a close that does not throw.
		/// </summary>
		private void btnCloseCommunication_Click(object sender, EventArgs e)
		{
			if (this.coreObj == null)
			{
				this.showMessageNotStartedCommunication();
			}
			else
            {
				this.closeCommunication();

                this.EnableSendMessage(true);
                this.resetBlockedMessage();
            }
		}

		private void lstboxCommands_SelectedValueChanged(object sender, EventArgs e)
		{
			// A null selection is ignored. Otherwise the textual fields, the icon preview and any
			// pending NFZ message list are cleared before the new command is shown.
			if (((ListBox)sender).SelectedItem == null)
				return;

			this.emptyStringMessages();
			managelblSelectedIcon(null);

            if (this.msgNFZ != null)
            {
                this.msgNFZ.Clear();
                this.msgNFZ = null;
            }

			// The command is always looked up as a harness command and shown in propGridCommandHC,
			// whatever the caption.
			setObject(((ListBox)sender).SelectedItem.ToString(), propGridCommandHC, HarnessForm.CAPTION_HARNESS);
		}

		private void emptyStringMessages()
		{
			txtBrowseHC.Text = string.Empty;
			txtTextualMessage.Text = string.Empty;
			TextualMessage = string.Empty;
			resetTxtBrowseFw();
			resetProgressBar();
		}

		private void managelblSelectedIcon(string fileName)
		{
			// A null or empty name hides the label and clears the preview. A name ending in "raw",
			// in any case, makes the label visible without loading an image.
			if (string.IsNullOrEmpty(fileName))
			{
				lblSelectedObject.Visible = false;
				lblSelectedObject.Text = string.Empty;
				pboxIcon.Image = null;
			}
			else
			{
				try
				{
					lblSelectedObject.Visible = true;

                    if(!fileName.EndsWith("raw", StringComparison.CurrentCultureIgnoreCase))
    					loadImageFromStream(fileName);
				}
				catch (OutOfMemoryException) //if the file has size = 0 I think it is a OutOfMemoryException
				{
                    this.EnableSendMessage(true);
				}
			}
		}

		/// <summary>
		/// It creates the new icon contained in the field selectedIcon to add to the property grid
		/// </summary>
		private void loadImageFromStream(string fileName)
		{
			// StreamFromFile may return null, and then the icon and label are left unchanged. Any
			// error while decoding the image is ignored, and the finally block closes the stream;
			// a decoded image keeps its stream open, as GDI+ reads it while the icon is shown.
			MemoryStream stream = Common.StreamFromFile(fileName);
			
			if (stream == null)
				return;

			// The stream is rewound so the decoder reads from its first byte.
			stream.Position = 0;

			try
			{
				Image newIcon = Image.FromStream(stream);
				stream = null;
				pboxIcon.Image = newIcon;
				// For a 32 by 32 image the label reads "Dimension icon:32 x 32".
				lblSelectedObject.Text = string.Format("{0}:{1} x {2}", "Dimension icon", 
																		pboxIcon.Image.Size.Width.ToString(),
																		pboxIcon.Image.Size.Height.ToString());
			}
			catch
			{
			}
			finally
			{
				if (stream != null)
				{
					stream.Close();
					stream = null;
				}
			}
		}

		/// <summary>
		/// It puts in the table the object to show 
		/// </summary>
		/// <param name="messageName">Message name</param>
		/// <param name="pgrid">PropertyGrid used to show on screen</param>
		/// <param name="who">Harness or Simulator</param>
		private void setObject(string messageName, PropertyGrid pgrid, string who)
		{
			// The grid shows the result of Clone, not the stored dictionary entry. An unknown name
			// leaves newObj null, so the grid is emptied and the selected-command label keeps its
			// old text. The caption's max-byte box is cleared either way.
			object newObj = null;
			if (who == HarnessForm.CAPTION_HARNESS)
			{
				txtSendMaxByteHC.Text = string.Empty;
				if (commandsHMessage.ContainsKey(messageName))
				{
					newObj = commandsHMessage[messageName].Clone();
					lblSelectedCommandHC.Text = messageName;
				}
			}
			else if (who == HarnessForm.CAPTION_SIMULATOR)
			{
				txtSendMaxByteHS.Text = string.Empty;
				if (commandsSMessage.ContainsKey(messageName))
				{
					newObj = commandsSMessage[messageName].Clone();
					lblSelectedCommandHS.Text = messageName;
				}
			}

			// The grid is set to null first and then to the new object.
			pgrid.SelectedObject = null;
			pgrid.SelectedObject = newObj;
		}
	}
}
