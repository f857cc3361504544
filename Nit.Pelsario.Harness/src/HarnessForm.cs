  /*
   * Runs a Windows Forms test window that either sends protocol requests to a device or, under the
   * simulator caption, answers as the device, and it logs all traffic in one list view. The create
   * methods each build one message, record the current action, store the message in listCommands,
   * add a log row and pass it to coreObj.SendMessage. Received messages arrive through the show
   * methods, which store the object on the calling thread and then marshal onto the UI thread with
   * Invoke to add a formatted row. Some replies also update shared state: firmware and hardware
   * versions in upd and dev, the pause period, and the retry state of the core's command manager.
   * Every log row takes its Tag from the object stored last, so addObjectToListCommand must run
   * before buildListViewItem.
   */
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.Drawing;
  using System.Linq;
  using System.Windows.Forms;
  using Nit.Pelsario.Comm.Core;
  using Nit.Pelsario.Comm.SessionManager;
  using Nit.Pelsario.Comm.Command;
  using System.Threading;
  using System.Diagnostics; // for Debug.WriteLine()
  using Nit.Pelsario.Comm.CommandManager;
  using Message = Nit.Pelsario.Comm.Command.Message;
  using Version = Nit.Pelsario.UpdateLib.Version;
  
  // Updater
  using Nit.Pelsario.UpdateLib;
  
  // MH
  using Nit.Pelsario.MultimediaHelper;
  using fmh;
  
namespace Nit.Pelsario.Harness
  {
    public partial class HarnessForm : Form
    {
        #region BACKING STORE
        /// <summary>
        /// The form's Text is compared with these two captions to pick the log row colour in
        /// getForeColor and to decide whether TextualMessage writes into the command grid.
        /// </summary>
        private const string CAPTION_HARNESS = "HARNESS";
        private const string CAPTION_SIMULATOR = "DEVICE SIMULATOR";
        private Panel pnlLogo;
        private SplitContainer splitCntrMain;
        private SplitContainer splitCntrInfoComunication;
        private SplitContainer splitCntrInfoChild;
        /// <summary>
        /// Every logged message, sent or received, becomes one row here; each row's Tag holds the
        /// object stored in listCommands just before the row was added.
        /// </summary>
        private ListView listViewComunicationFlow;
        private PropertyGrid propGridInfo;
        private TabControl tabCntrHS;
        private Panel pnlImage;
        private GroupBox grbWorkAs;
        private RadioButton rdoSimulator;
        private RadioButton rdoHarness;
        private GroupBox grbPort;
        private RadioButton rdoETH;
        private RadioButton rdoUSB;
        private RadioButton rdoCOM;
        private OpenFileDialog openFileDialog;
        private ColumnHeader clmCommand;
        private Button btnClearListObject;
        private ColumnHeader clmDateTime;
        private ColumnHeader clmAction;
        private TabPage tabpgHarnessClient;
        private Panel pnlCH;
        private Button btnCloseCommHC;
        private ComboBox cmbPortHC;
        private Button btnOpenCommHC;
        private Button btnSearchFileHC;
        private TextBox txtXmlFileNameHC;
        private Label label10;
        private Label lblCationNosbaFileHC;
        private Label lblCommands;
        private ListBox lstboxCommandsHC;
        private Label lblBrowse;
        private Button btnBrowseFor;
        private TextBox txtBrowseHC;
        private PropertyGrid propGridCommandHC;
        private Button btnSendMessageHC;
        private TabPage tabpgDeviceSimulator;
        private Panel pnlSimulatorH;
        private Button btnCloseCommHS;
        private Label lblCationNosbaFileHS;
        private Button btnSearchFileHS;
        private TextBox txtXmlFileNameHS;
        private Label label13;
        private ComboBox cmbPortHS;
        private Button btnOpenCommHS;
        private Button btnSendMessageHS;
        private PropertyGrid propGridCommandHS;
        private ListBox lstboxCommandsHS;
        private Label label14;
        private PictureBox pboxIcon;
        private Label lblSelectedObject;
        private Label lblSelectedCommandHC;
        private Label lblSelectedCommandHS;
        private CheckBox chkAutomaticAck;
        private GroupBox grbGeneralCommandHc;
        private Button btnSendGeneraMsgHc;
        private Label lblInfoHc;
        private Label lblPDHc;
        private Label lblFCHc;
        private Label lblFTHc;
        private TextBox txtINFOHc;
        private TextBox txtPDHc;
        private TextBox txtFCHc;
        private TextBox txtFTHc;
        private GroupBox grbGeneralCommandHs;
        private Button btnSendGeneraMsgHs;
        private Label lblInfoHs;
        private Label lblPDHs;
        private Label lblFCHs;
        private Label lblFTHs;
        private TextBox txtInfoHs;
        private TextBox txtPDHs;
        private TextBox txtFCHs;
        private TextBox txtFTHs;
        private Button btnStartSessionHS;
        private CheckBox chkCloseCommSectionHS;
        private CheckBox chkAutomaticAckHS;
        private Button btnStartSessionHC;
        private CheckBox chkCloseCommSectionHC;
        private CheckBox chkRetryCmdHC;
        private CheckBox chkRetryCmdHS;
        private ColumnHeader clmFrame;
        private Label lblSendMaxByte;
        private TextBox txtSendMaxByteHC;
        private Label lblSendMaxByteHS;
        private TextBox txtSendMaxByteHS;
        private TextBox txtTextualMessage;
        private Label lblTextualMessage;
        private Button btnwriteTextualMsgHC;
        private Label lblLog;
        private TextBox txtRetryHC;
        private TextBox txtRetryHS;
        private Button btnBrowseFW;
        private TextBox txtBrowseFW;
        private Button btnFwUpgrade;
        private GroupBox groupBox1;
        private Label label1;
        private ProgressBar progrBarFW;
        private Label lblActualStep;
        private Label lblStep;
        private Button btnDevIdent;
        private Button btnDevValid;
        private CheckBox MessageChk;
        /// <summary>
        /// Shows the major and minor firmware version from the last ResponseFwVersion received.
        /// </summary>
        private Label VersionLbl;
        /// <summary>
        /// When unchecked, buildListViewItem adds no rows, but messages are still appended to
        /// listCommands, so the stored list and the visible log can differ in length.
        /// </summary>
        private CheckBox CommandChk;
        private Label SessionCmdNumLbl;
        /// <summary>
        /// Container the Windows Forms designer uses for components that need disposing with the
        /// form.
        /// </summary>
        private IContainer components = null;
        /// <summary>
        /// Path from the last file dialog opened by either tab; set to empty when that dialog is
        /// cancelled, while xmlScript keeps the previously loaded script.
        /// </summary>
        private string fileScriptPath = string.Empty;
        private string fileSessionsPath = string.Empty;
        #endregion
        #region PUBLIC METHODS
        /// <summary>
        /// Builds the controls only; no application-level handlers are attached, and isLogActive
        /// stays false.
        /// </summary>
        public HarnessForm()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Runs the parameterless constructor first, so the controls exist before the handlers are
        /// attached and the log flag is stored.
        /// </summary>
        public HarnessForm(bool logArg)
            : this()
        {
            // Both events are static on Application, so these handlers stay subscribed for the
            // life of the process, and the exit handler keeps a reference to this form.
            // ThreadException receives unhandled exceptions raised on Windows Forms UI threads.
            Application.ApplicationExit += new EventHandler(this.OnApplicationExit);
            Application.ThreadException += new ThreadExceptionEventHandler(HarnessForm.AppUnhandledException);
            // Stores the flag passed in by the creator of the form; this class does not set it
            // anywhere else.
            isLogActive = logArg;
        }
        #endregion

        #region PRIVATE METHODS
        #region VIEW PRIVATE METHODS (CONTROLS, ICONS...)
        /// <summary>
        /// read the selected xml script file.
        /// </summary>
        private void openDialog_Click(object sender, EventArgs e)
        {
            // A cancelled or failed dialog returns an empty string, which replaces the stored path
            // before the check below.
            fileScriptPath = openFileDialogWindow("xml files (*.xml)|*.xml|All files (*.*)|*.*");
            // On cancel the method returns before reading, so xmlScript keeps the script that was
            // loaded earlier.
            if (string.IsNullOrEmpty(fileScriptPath)) return;
            xmlScript = Common.XmlStringFromFile(fileScriptPath);
        }
        /// <summary>
        /// read the selected xml script file.
        /// </summary>
        private void openDialogSim_Click(object sender, EventArgs e)
        {
            // Writes the same two fields as the harness handler, so whichever tab opened a file
            // last sets the script for both.
            fileScriptPath = openFileDialogWindow("xml files (*.xml)|*.xml|All files (*.*)|*.*");
            if (string.IsNullOrEmpty(fileScriptPath)) return;
            xmlScript = Common.XmlStringFromFile(fileScriptPath);
        }
        #endregion
        #region PROPERTIES
        // Sets and gets the TextualMessage.
        public string TextualMessage
        {

            get
            {
                return textualMessage;
            }
            set
            {
                // The value is stored before the checks, so a null or empty value still replaces
                // the previous text.
                textualMessage = value;
                // An empty value never reaches the command grid; it only clears the text box
                // below.
                if (!string.IsNullOrEmpty(value))
                {
                    // Only in harness mode is the text pushed into the selected command; in
                    // simulator mode it is stored and shown but not applied.
                    if (this.Text == CAPTION_HARNESS)
                    {
                        // The grid's selected object is cast to IMessage, so a selected object
                        // that does not implement it throws InvalidCastException here. Refresh
                        // then redraws the grid so it shows the changed message.
                        CommonForCommands.SetExecuteTextualMessage((IMessage)propGridCommandHC.SelectedObject, textualMessage);
                        propGridCommandHC.Refresh();
                    }
                }
                // Runs in every case, so the text box always mirrors the stored value.
                txtTextualMessage.Text = textualMessage;
            }
        }
        #endregion
        #region CALLBACKS
        private void HarnessForm_SendBlockedMessage(int index)
        {

        }

        #endregion

        #region AUXILIAR METHODS
        /// <summary>
        /// The action currently being created or shown; exception dialogs report it by name, and
        /// each create or show method sets it back to None when it ends.
        /// </summary>
        private StartingAction action = StartingAction.None;
        /// <summary>
        /// Holds every logged object in the order it was logged. buildListViewItem tags each new
        /// row with the last entry, which links a row to its message.
        /// </summary>
        private List<object> listCommands = new List<object>();
        /// <summary>
        /// The communication core used for sending, flushing queued messages and, through
        /// commandManager, retry state; it must be set before any create method or the Ack branch
        /// of showResponseCommand runs.
        /// </summary>
        private Core coreObj = null;
        /// <summary>
        /// Text of the script file read by the open dialog handlers; it is replaced only when a
        /// file is actually chosen.
        /// </summary>
        private string xmlScript = string.Empty;
        private string xmlSessions = string.Empty;
        private string serialPortH = string.Empty;
        private string serialPortS = string.Empty;
        private Dictionary<string, IMessage> commandsHMessage = null;
        private Dictionary<string, IMessage> commandsSMessage = null;
        private Dictionary<string, IMessage> commandsHIconsMessage = null;
        private Dictionary<string, IMessage> commandsHAudioMessage = null;
        private Dictionary<string, IMessage> commandsHFontMessage = null;
        private Dictionary<string, IMessage> commandsHTextualMessage = null;
        private SessionController sc = null;
        private Session session = null;
        // Variables de Version
        private Updater upd = null;
        /// <summary>
        /// Receives firmware and hardware versions from the matching replies when not null, and is
        /// passed to each new Updater built on ExecuteMuteVolume.
        /// </summary>
        private DeviceInformation dev = null;
        private string textualMessage = string.Empty;
        private bool enableSendMessage = true;
        private IMessage[] blockedMessage = null;
        private int ackNackBlockedFrames = 0;
        private List<IMessage> msgNFZ = null;
        private int NFZmessagesCount = 0;


        private bool isNfzBlockActive = false;
        private int numBlockToSend = -2;
        private bool isLogActive = false;
        private bool isSessionInExecution = false;
        private int actCommandNum = 0;
        private bool isFirstRetry = false;

        // MH
        private Nit.Pelsario.MultimediaHelper.Graphics mh = null;                 // Manejador de imagenes.

        // State of the frame last sent, kept by the core.
        private CommandStatus commandManager { get { return coreObj.CommandManager; } }
        // Pause between messages asked by the device (PermisionNackToHOST).
        private UInt16 PeriodMsgsPause = 0;
        // Sends of a register segment the device refused.
        private const int MaxRetries = 3;
        // Hardware version and the two process-data bytes of a received AskObjectModel.
        private TextBox txtHardwareVersion = new TextBox();
        private TextBox txtObjectModelN = new TextBox();
        private TextBox txtObjectModelX = new TextBox();
        #endregion
        /// <summary>
        /// Builds a two-line message from the action name and the exception text; for example
        /// action AskCreate with message "timeout" gives "An exception occures during action :
        /// AskCreate." then "Exception message: timeout", under the product name with a stop icon.
        /// </summary>
        private void showExceptionMessageBoxDialog(string exceptionMessage, StartingAction action)
        {
            string caption = Application.ProductName;
            string text = string.Format("{0}: {1}.\n{2}: {3}", "An exception occures during action ", Enum.Format(typeof(StartingAction), action, "G"), "Exception message", exceptionMessage);
            MessageBox.Show(text, caption, MessageBoxButtons.OK, MessageBoxIcon.Hand);
        }
        /// <summary>
        /// Warning box titled with the current form caption, so it reads HARNESS or DEVICE
        /// SIMULATOR depending on the mode.
        /// </summary>
        private void showMessageNotStartedCommunication()
        {
            MessageBox.Show(string.Format("{0}.", "Communication has not been initialized"), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }
        /// <summary>
        /// Shows the shared open dialog and returns the chosen path, or an empty string when the
        /// user cancels or the dialog throws. Callers treat an empty result as "nothing chosen".
        /// </summary>
        private string openFileDialogWindow(string filter)
        {
            string fileScript = string.Empty;
            // The start folder is set on each call, though with RestoreDirectory false the process
            // current directory may follow the user's last choice.
            openFileDialog.InitialDirectory = "c:\\";
            if (!string.IsNullOrEmpty(filter))
                openFileDialog.Filter = filter;
            else
                openFileDialog.Filter = "All files (*.*)|*.*";
            // FilterIndex is one-based, so with the two-entry xml filter the dialog opens on the
            // second entry, "All files".
            openFileDialog.FilterIndex = 2;
            // With RestoreDirectory false the current directory is not put back after the dialog
            // closes, so later relative paths resolve against the folder the user browsed to.
            openFileDialog.RestoreDirectory = false;
            openFileDialog.AddExtension = true;
            try
            {
                // Any result other than OK leaves the empty default, which is how cancel is
                // reported.
                if (openFileDialog.ShowDialog() == DialogResult.OK)
                    fileScript = openFileDialog.FileName;
            }
            catch (Exception)
            {
                // A failure is reported as "nothing chosen" and sending is enabled again, so the
                // form is not left with sending switched off.
                fileScript = string.Empty;
                EnableSendMessage(true);
            }
            return fileScript;
        }

        /// <summary>
        /// The argument is not read; the colour depends only on the caption: Fuchsia for HARNESS,
        /// Maroon for DEVICE SIMULATOR and Black for any other caption. It colours rows from the
        /// six-argument buildListViewItem only.
        /// </summary>
        private Color getForeColor(StartingAction actionRequest)
        {
            if (this.Text == CAPTION_HARNESS)
                return Color.Fuchsia;
            else if (this.Text == CAPTION_SIMULATOR)
                return Color.Maroon;
            else
                return Color.Black;
        }
        /// <summary>
        /// Stores the result string before the row is built, so the new row's Tag is this string
        /// and not an earlier message.
        /// </summary>
        private void createOpenComunicationResult( string result, StartingAction action)
        {
            addObjectToListCommand(result);
            buildListViewItem(listViewComunicationFlow, result, action, listViewComunicationFlow.Font, View.Details, true);
        }
        /// <summary>
        /// Same pattern as the other create methods: set action so a failure names it, store the
        /// message, add a row and then send. Storing and logging come before SendMessage, so a
        /// failed send still leaves its row in the log.
        /// </summary>
        private void createAskModObj()
        {
            // Set before the try so showExceptionMessageBoxDialog can report which step failed.
            action = StartingAction.AskCreate;
            try
            {
                AskObjectModel ask = new AskObjectModel();
                addObjectToListCommand(ask);
                buildListViewItem(listViewComunicationFlow, ask, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(ask);
            }
            catch (Exception ex)
            {
                // Sending is enabled again after a failure so the user can retry.
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            // Reset after both success and failure, so a later exception from a show method does
            // not report this action.
            action = StartingAction.None;
        }
        /// <summary>
        /// Builds and sends one ExecuteNack, logged with its own action so it can be told apart
        /// from acks in the log.
        /// </summary>
        private void createSendNack()
        {
            action = StartingAction.ExecuteNack;
            try
            {
                ExecuteNack execute = new ExecuteNack();
                addObjectToListCommand(execute);
                buildListViewItem(listViewComunicationFlow, execute, StartingAction.ExecuteNack, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(execute);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Builds and sends one ExecuteTryConnection; a failure is reported under
        /// ExecuteTryConnection and sending is enabled again.
        /// </summary>
        private void createTryConnection()
        {
            action = StartingAction.ExecuteTryConnection;
            try
            {
                ExecuteTryConnection execute = new ExecuteTryConnection();
                addObjectToListCommand(execute);
                buildListViewItem(listViewComunicationFlow, execute, StartingAction.ExecuteTryConnection, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(execute);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Asks the device for its firmware version; the reply arrives through showResponseCommand,
        /// which updates VersionLbl, upd and dev.
        /// </summary>
        private void createAskFwVersion()
        {
            action = StartingAction.AskCreate;
            try
            {
                AskFwVersion ask = new AskFwVersion();
                addObjectToListCommand(ask);
                buildListViewItem(listViewComunicationFlow, ask, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(ask);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Asks the device for its hardware version; the matching reply updates dev, upd and
        /// txtHardwareVersion in showResponseCommand.
        /// </summary>
        private void createAskHWVersion()
        {
            action = StartingAction.AskCreate;
            try
            {
                AskHwVersion ask = new AskHwVersion();
                addObjectToListCommand(ask);
                buildListViewItem(listViewComunicationFlow, ask, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(ask);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Sends an AskBuffer request, logged under AskCreate like the other ask builders.
        /// </summary>
        private void createASKBuffer()
        {
            action = StartingAction.AskCreate;
            try
            {
                AskBuffer ask = new AskBuffer();
                addObjectToListCommand(ask);
                buildListViewItem(listViewComunicationFlow, ask, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(ask);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Sends an AskLingGroup request, logged under AskCreate.
        /// </summary>
        private void createASKLangGroup()
        {
            action = StartingAction.AskCreate;
            try
            {
                AskLingGroup ask = new AskLingGroup();
                addObjectToListCommand(ask);
                buildListViewItem(listViewComunicationFlow, ask, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(ask);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Same steps as the other builders but with no try block, so an exception from
        /// construction, logging or SendMessage goes to the caller and action is then not reset to
        /// None.
        /// </summary>
        private void createSendAck()
        {
            action = StartingAction.ExecuteAck;
            ExecuteAck execute = new ExecuteAck();
            addObjectToListCommand(execute);
            buildListViewItem(listViewComunicationFlow, execute, StartingAction.ExecuteAck, listViewComunicationFlow.Font, View.Details, true);
            coreObj.SendMessage(execute);
            action = StartingAction.None;
        }
        /// <summary>
        /// Turns a spaced hex string into bytes by removing blanks and splitting it into
        /// two-character chunks. For example "0A 1B" becomes "0A1B", then chunks "0A" and "1B",
        /// then two bytes as converted by Common.GetIntFromHex. A null argument throws at Replace.
        /// </summary>
        private byte[] getBytesFromHexString(string stringHex)
        {
            byte[] hexDataArray = null;
            // Elimino los odd blanks del string.
            string stringWithOutBlanks = stringHex.Replace(" ", "");
            // Lo separo antes de convertir. Para luego agregar en el array a devolver.
            List<string> tmp = new List<string>();
            // Length of the current chunk: two characters, or one when only a single character is
            // left.
            int cant = 0;
            // Steps two characters at a time; with an odd count such as "ABC" the last chunk is
            // the lone "C", so the array gets one element per chunk, here two.
            for (int i = 0; i < stringWithOutBlanks.Length; i = i + 2)
            {
                // Substring(i) is the rest of the string, so this checks whether a full pair
                // remains.
                if (stringWithOutBlanks.Substring(i).Length >= 2)
                    cant = 2;
                else
                    cant = stringWithOutBlanks.Substring(i).Length;
                // Substring(i, cant) never reads past the end because cant was capped to what
                // remains.
                tmp.Add(stringWithOutBlanks.Substring(i, cant));
            }
            // One byte per chunk; elements not written below stay zero.
            hexDataArray = new byte[tmp.Count];
            // Iterating string list, storing item to temp member.
            for (int i = 0; i < tmp.Count; i++)
            {
                // Convert.ToByte throws when the value falls outside 0 to 255, which the caller's
                // catch turns into an error dialog.
                if (!string.IsNullOrEmpty(tmp[i])) hexDataArray.SetValue(Convert.ToByte(Common.GetIntFromHex(tmp[i])), i);
            }
            // An all-blank input yields an empty array, not null.
            return hexDataArray;
        }
        /// <summary>
        /// Builds a raw Message from four hex strings typed in the form and sends it. Empty strings
        /// leave FT at 0 and the byte fields null.
        /// </summary>
        private void createGeneralMessage(string ft, string fc, string pd, string info)
        {
            action = StartingAction.CreateGeneralMessage;
            try
            {
                // FT is converted as a single number, so it must fit in one byte; for example "01"
                // gives 1, as read by Common.GetIntFromHex.
                byte ftArg = !string.IsNullOrEmpty(ft) ? Convert.ToByte(Common.GetIntFromHex(ft)) : (byte)0;
                // FC, PD and INFO may hold several bytes; for example a PD of "0A 0B" becomes the
                // two bytes 0x0A and 0x0B.
                byte[] fcArg = !string.IsNullOrEmpty(fc) ? getBytesFromHexString(fc) : null;
                byte[] pdArg = !string.IsNullOrEmpty(pd) ? getBytesFromHexString(pd) : null;
                byte[] infoArg = !string.IsNullOrEmpty(info) ? getBytesFromHexString(info) : null;
                Message MessageFromBox = new Message();
                MessageFromBox.FieldFT = ftArg;
                MessageFromBox.FieldFC = fcArg;
                MessageFromBox.FieldPD = pdArg;
                MessageFromBox.FieldINFO = infoArg;
                // The FT byte is read as a Message.Type only to choose the log label and the
                // action an exception would report; any value that is not Ask, Execute or Resp is
                // logged as UnknownCommand but is still sent.
                Message.Type messageType = (Message.Type)MessageFromBox.FieldFT;
                if (messageType == Message.Type.Ask)
                    action = StartingAction.Ask;
                else if (messageType == Message.Type.Execute)
                    action = StartingAction.Execute;
                else if (messageType == Message.Type.Resp)
                    action = StartingAction.Response;
                else
                    action = StartingAction.UnknownCommand;
                addObjectToListCommand(MessageFromBox);
                // The seven-argument overload adds the frame's hex bytes as a fourth column and
                // paints the row blue.
                buildListViewItem(listViewComunicationFlow, MessageFromBox, action, listViewComunicationFlow.Font, View.Details, true, Color.Blue);
                setRetrySendMessage();
                coreObj.SendMessage(MessageFromBox);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Simulator reply with fixed constructor arguments; every firmware version reply sent from
        /// here carries the same values.
        /// </summary>
        private void createRespFwVersion()
        {
            action = StartingAction.ResponseCreate;
            try
            {
                ResponseFwVersion response = new ResponseFwVersion(3, 4, 54);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Extended firmware version reply, also with fixed arguments and logged as ResponseCreate.
        /// </summary>
        private void createRespFwVersionEx()
        {
            action = StartingAction.ResponseCreate;
            try
            {
                ResponseFwVersionEx response = new ResponseFwVersionEx(1, 3, 4, 54);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Fixed hardware version reply; a failure is reported under Response while the row is
        /// labelled ResponseCreate.
        /// </summary>
        private void createRespHwVersion()
        {
            action = StartingAction.Response;
            try
            {
                ResponseHwVersion response = new ResponseHwVersion(1, 1, 0);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Extended hardware version reply with fixed arguments, handled the same way as
        /// createRespHwVersion.
        /// </summary>
        private void createRespHwVersionEx()
        {
            action = StartingAction.Response;
            try
            {
                ResponseHwVersionEx response = new ResponseHwVersionEx(2,1, 1, 0);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Object model reply with fixed arguments, logged as ResponseCreate.
        /// </summary>
        private void createRespModObj()
        {
            action = StartingAction.Response;
            try
            {
                ResponseObjectModel response = new ResponseObjectModel(17, 0);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Buffer reply with one fixed argument, logged as ResponseCreate.
        /// </summary>
        private void createRespBuffer()
        {
            action = StartingAction.Response;
            try
            {
                ResponseBuffer response = new ResponseBuffer(50);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Language group reply with five fixed arguments, logged as ResponseCreate.
        /// </summary>
        private void createRespLangGroup()
        {
            action = StartingAction.Response;
            try
            {
                ResponseLingGroup response = new ResponseLingGroup(1, 1, 2, 9, 5);
                addObjectToListCommand(response);
                buildListViewItem(listViewComunicationFlow, response, StartingAction.ResponseCreate, listViewComunicationFlow.Font, View.Details, true);
                coreObj.SendMessage(response);
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Logs a received message. A ResponseBlockSendFragment is expanded with its factory info;
        /// any other type gets a single row labelled Ask.
        /// </summary>
        private void showMessagesCommand(object response)
        {
            try
            {
                addObjectToListCommand(response);
                // Control.Invoke runs the delegate on the form's UI thread and waits for it; an
                // exception thrown inside is rethrown here, so the catch below also covers
                // formatting errors.
                this.Invoke((MethodInvoker)delegate
                {
                    IMessage r = (IMessage)response;
                    // Computed for every message but used only in the final else branch.
                    string rstrForListview = r.ToString(22, 22);
                    if (r.GetType() == typeof(ResponseBlockSendFragment))
                    { 
                        
                        string message = string.Empty;
                        StartingAction responseAsk = StartingAction.Response;
                        message = r.ToString(16, 16);

                        // The first INFO byte picks how FactoryInfo is read: 0, 1 or 2 reads it as
                        // Nfz and labels the row ResponseLBinfo, and any higher value such as 3
                        // reads it as MasDatos and labels the row ResponseLBmtu. An empty or null
                        // INFO throws.
                        if (r.FieldINFO[0] <= 2)
                        {
                            message += string.Concat(",", ((Nfz)r.FactoryInfo).ToString(22, 22));

                            responseAsk = StartingAction.ResponseLBinfo;
                        }
                        else
                        {
                            message += string.Concat(",", ((MasDatos)r.FactoryInfo).ToString(22, 22));


                            responseAsk = StartingAction.ResponseLBmtu;
                        }
                        // One row holds the message header and, after a comma, its factory info
                        // text.
                        buildListViewItem(listViewComunicationFlow, message, responseAsk, listViewComunicationFlow.Font, View.Details, true);

                    }
                    else
                        buildListViewItem(listViewComunicationFlow, rstrForListview, StartingAction.Ask, listViewComunicationFlow.Font, View.Details, true);
                });
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            // Reset to None, although this method never sets action itself.
            action = StartingAction.None;
        }

        /// <summary>
        /// Logs a received reply with type-specific detail. A few reply types also change shared
        /// state: the pause period, upd and dev versions, txtHardwareVersion, the updater instance
        /// and the core's retry settings. Types are matched exactly with GetType, so a subclass of
        /// a listed type falls to the generic row at the end.
        /// </summary>
        private void showResponseCommand(object response)
        {
            try
            {
                addObjectToListCommand(response);
                // Runs on the UI thread, so the label, text box and list view updates below are
                // made on their owning thread; Invoke waits until they finish.
                this.Invoke((MethodInvoker)delegate
                {
                    IMessage r = (IMessage)response;
                    
                    // An Ack is logged only when commandManager reports the last frame as an
                    // acknowledged Ask; any other Ack is stored in listCommands but gets no row.
                    if (r.GetType() == typeof(Ack))
                    {
                        // Uses coreObj through commandManager, so an Ack received while coreObj is
                        // null throws, and the catch shows a dialog.
                        if (commandManager.IsInAck(new Message.Type[] { Message.Type.Ask }))
                        {
                            buildListViewItem(listViewComunicationFlow, "[MSG-OK]", StartingAction.AskLB, listViewComunicationFlow.Font, View.Details, true);
                        }
                    }
                    else if (r.GetType() == typeof(ResponseBufferFree))
                    {
                        // Adds the reported maximum message length after the header.
                        string message = r.ToString(16, 16);
                        message = message + " , " + ((ResponseBufferFree)r).FieldMaxMsgLen.ToString();
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseBF, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(PermisionNackToHOST))
                    {
                        // The pause value is shown in the row and also stored in PeriodMsgsPause.
                        string message = r.ToString(16, 16);
                        message = message + " , " + ((PermisionNackToHOST)r).FieldPeriodMsgsPause.ToString();
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseNHP, listViewComunicationFlow.Font, View.Details, true);
                        // Each new permission nack replaces the previous pause value.
                        PeriodMsgsPause = (UInt16)((PermisionNackToHOST)r).FieldPeriodMsgsPause;
                    }
                    else if (r.GetType() == typeof(ResponseStateElement))
                    {
                        string message = r.ToString(16, 16);
                        message = message + " , ";
                        ResponseStateElement rse = (ResponseStateElement)r;
                        // N= is the element count; only when it is exactly 1 is the first state
                        // byte added as "-М=", for example N=1 with state 4 gives "N=1-М=4". Any
                        // other count adds a space.
                        message = message + "N=" + rse.FieldNumber.ToString() + ((rse.FieldNumber == 1) ? "-М=" + rse.FieldState[0].ToString() : " ");
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseBF, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseClearStateRegion))
                    {
                        string message = r.ToString(16, 16);
                        message = message + " , ";
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseBF, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseClearState))
                    {
                        string message = r.ToString(16, 16);
                        message = message + " , ";
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseStateElementId))
                    {
                        string message = r.ToString(16, 16);
                        message = message + " , ";
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseStateRegionId))
                    {
                        string message = r.ToString(16, 16);
                        message = message + " , ";
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseConfigurationDescription))
                    {
                        string message = r.ToString(16, 16);
                        ResponseConfigurationDescription rcd = (ResponseConfigurationDescription)r;
                        // Builds one row as "HPP=…, A=…, DIM=…" and so on; array fields are
                        // written value by value, each followed by a space.
                        message = String.Concat(message, " , ", "HPP=", rcd.FieldHardwarePlatform.ToString(), ", A=", rcd.FieldAudio.ToString(), ", DIM=");
                        // An empty array writes nothing after its label; a null array throws on
                        // Length and ends in the error dialog.
                        for (int dimCount = 0; dimCount < rcd.FieldDisplayInputMethod.Length; dimCount++)
                            message = String.Concat(message, rcd.FieldDisplayInputMethod[dimCount], " ");
                        message = String.Concat(message, ", IND=", rcd.FieldIndications.ToString());
                        message = String.Concat(message, ", NSE=", rcd.FieldNumberOfSoftwareElements.ToString());
                        message = String.Concat(message, ", NML=", rcd.FieldNumberMultiLine.ToString());
                        message = String.Concat(message, ", LG=");
                        for (int lgCount = 0; lgCount < rcd.FieldLanguageGroups.Length; lgCount++)
                            message = String.Concat(message, rcd.FieldLanguageGroups[lgCount], " ");
                        message = String.Concat(message, ", NIG=", rcd.FieldNumberIconGroups.ToString());
                        message = String.Concat(message, " ");
                        // Each software element is written in square brackets using its own
                        // ToString(32, 32).
                        foreach (var item in rcd.FieldSoftwareElements)
                        {
                            message = String.Concat(message, "[");
                            message = String.Concat(message, item.ToString(32, 32));
                            message = String.Concat(message, "]");
                        }
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseCd, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseIconGroupDescription))
                    {
                        string message = r.ToString(16, 16);
                        ResponseIconGroupDescription rigd = (ResponseIconGroupDescription)r;
                        message = String.Concat(message, " , ", "NI=", rigd.FieldNumberOfIcons.ToString());
                        message = String.Concat(message, ", SES=");
                        // Writes each mask or SES value followed by a space, then one bracketed
                        // group per icon descriptor.
                        for (int sesCount = 0; sesCount < rigd.FieldMaskOrSes.Length; sesCount++)
                            message = String.Concat(message, rigd.FieldMaskOrSes[sesCount], " ");
                        foreach (var item in rigd.FieldIconsDescriptor)
                        {
                            message = String.Concat(message, "[");
                            message = String.Concat(message, "I=");
                            message = String.Concat(message, item.FieldIconNumber);
                            message = String.Concat(message, " TY=");
                            message = String.Concat(message, item.FieldIconType);
                            message = String.Concat(message, " A=");
                            // The size is read as a 16-bit value from the first two bytes in the
                            // machine's byte order; on a little-endian machine the bytes 0x10 0x02
                            // give 0x0210, which is 528. Fewer than two bytes throws.
                            message = String.Concat(message, BitConverter.ToUInt16(item.FieldIconSize, 0));
                            message = String.Concat(message, " W=");
                            message = String.Concat(message, item.FieldWidthPixel);
                            message = String.Concat(message, " H=");
                            message = String.Concat(message, item.FieldHeightPixel);
                            message = String.Concat(message, "]");
                        }
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseItgd, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseIcon))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseAudioGroupDescription))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseAgd, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseAudio))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseFontGroupDescription))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseFgd, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ResponseFont))
                    {
                        string message = r.ToString(16, 16);
                        // Appends the character count read through the reply's FfactoryInfoMD
                        // member.
                        message += string.Concat(", CASTEADO - N:", ((ResponseFont)r).FfactoryInfoMD.FieldNumberOfCharacters.ToString());
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ExecuteTestVideo))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ExecuteTestVideo, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ExecuteShowState))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ExecuteTestVideo, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ExecuteMuteVolume))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ExecuteMuteVolume, listViewComunicationFlow.Font, View.Details, true);
                        // Each ExecuteMuteVolume replaces upd with a new Updater that writes
                        // through textoutArg and uses the current dev, so a version set on the
                        // previous updater does not carry over.
                        upd = new Updater(textoutArg, dev); // nuevo updater
                        // Starts an update right away with the fixed version 1.0; while it runs
                        // inside this Invoke, the UI thread is busy.
                        upd.update(new Version { Mayor = 1, Minor = 0 });
                    }
                    else if (r.GetType() == typeof(ResponseFwVersion))
                    {
                        // Uses ToString(32, 32) here instead of the (16, 16) used by most other
                        // branches.
                        string message = r.ToString(32, 32);
                        ResponseFwVersion rfwv = (ResponseFwVersion)r;
                        if (rfwv != null)
                        {
                            // Only major and minor go into the Version object; the revision
                            // appears in the log text only.
                            Version fwV = new Version { Mayor = rfwv.MajorVersionFW, Minor = rfwv.MinorVersionFW };
                            string ver = String.Concat(Common.Sp, 
                                                        ", MAJOR= ", Convert.ToString(rfwv.MajorVersionFW),
                                                        ", MINOR= ", Convert.ToString(rfwv.MinorVersionFW),
                                                        ", REV= ", Convert.ToString(rfwv.RevisionCountFW));
                            // upd and dev receive the version only if they exist at this point; an
                            // updater created later does not get it.
                            if (upd != null)
                                upd.FwV = fwV;
                            if (dev != null)
                                dev.FwV = fwV;
                            // VersionLbl shows the same major and minor that were just stored.
                            VersionLbl.Text = fwV.ToString();
                            message = string.Concat(message, " ", ver);
                        }
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ResponseFw, listViewComunicationFlow.Font, View.Details, true);

                    }
                    else if (r.GetType() == typeof(ResponseHwVersion))
                    {
                        string message = r.ToString(16, 16);
                        message = String.Concat(message, ", HW=");
                        message = String.Concat(message, ((ResponseHwVersion)r).FieldHardwarePlatform);
                        message = String.Concat(message, ", M=");
                        message = String.Concat(message, ((ResponseHwVersion)r).FieldMajorVersionHW);
                        message = String.Concat(message, ", m=");
                        message = String.Concat(message, ((ResponseHwVersion)r).FieldMinorVersionHW);

                        // Only major and minor form the stored version; the platform value is
                        // shown in the row only.
                        Version hwV = new Version{ Mayor = ((ResponseHwVersion)r).FieldMajorVersionHW,
                                                   Minor = ((ResponseHwVersion)r).FieldMinorVersionHW };
                        if (dev != null)
                            dev.HwV = hwV;
                        if (upd != null)
                            upd.HwV = hwV;
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                        // The hardware version text is written after the row, so the text box and
                        // the log agree.
                        txtHardwareVersion.Text = hwV.ToString();
                    }
                    else if (r.GetType() == typeof(NAckRegisterSegment))
                    {
                        string message = r.ToString(16, 16);
                        Debug.WriteLine("NACK wasn't put on queue; r=" + r.ToString());
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.Response, listViewComunicationFlow.Font, View.Details, true);
                        // Arms the core to send the refused segment again, with MaxRetries (3)
                        // left on its counter.
                        commandManager.ShouldRetransmit = true;
                        // Resets the counter to the full MaxRetries on each NAckRegisterSegment,
                        // so a later refusal starts again from 3.
                        commandManager.RetryCounter = MaxRetries;
                        // Clears the core's queue of pending messages after the retry state is
                        // set.
                        coreObj.FlushQueueMessages();

                    }
                    else
                        buildListViewItem(listViewComunicationFlow, r.ToString(16, 16), StartingAction.None, listViewComunicationFlow.Font, View.Details, true);
                });
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }

        /// <summary>
        /// Logs a received ask or execute message. An AskObjectModel also has its first two
        /// process-data bytes copied into the N and X text boxes.
        /// </summary>
        private void showAskCommand(object ask)
        {
            try
            {
                addObjectToListCommand(ask);
                // All text box and list view work below runs on the UI thread through Invoke.
                this.Invoke((MethodInvoker)delegate
                {
                    IMessage r = (IMessage)ask;
                    if (r.GetType() == typeof(AskObjectModel))
                    {
                        // The first two process-data bytes are passed on before the message is
                        // built. The text read from txtObjectModelN and txtObjectModelX afterwards is
                        // what appears in the N= and X= parts.
                        SetValueProcessDataAskObjectModel(r.FieldPD[0], r.FieldPD[1]);
                        // The text boxes were filled just above, so the row shows this message's
                        // bytes; for example process data 5 and 12 end the row with "[N=5,X=12]".
                        // Process data shorter than two bytes throws before this line.
                        string message = r.ToString(16, 16);
                        message = String.Concat(message, ", ");
                        message = String.Concat(message, "[N=");
                        message = String.Concat(message, txtObjectModelN.Text);
                        message = String.Concat(message, "," );
                        message = String.Concat(message, "X=");
                        message = String.Concat(message, txtObjectModelX.Text);
                        message = String.Concat(message, "]");
                        // Every ask type listed here is labelled AskCreate in the log, even though
                        // these are received messages.
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(AskFwVersion))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(AskHwVersion))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(AskConfigurationDescription))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if(r.GetType()==typeof(AskBuffer))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);

                    }
                    else if (r.GetType() == typeof(AskLingGroup))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.AskCreate, listViewComunicationFlow.Font, View.Details, true);

                    }
                    else if (r.GetType() == typeof(ExecuteNack))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ExecuteNack, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else if (r.GetType() == typeof(ExecuteAck))
                    {
                        string message = r.ToString(16, 16);
                        buildListViewItem(listViewComunicationFlow, message, StartingAction.ExecuteAck, listViewComunicationFlow.Font, View.Details, true);
                    }
                    else
                        buildListViewItem(listViewComunicationFlow, r.ToString(16, 16), StartingAction.None, listViewComunicationFlow.Font, View.Details, true);
                });
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                EnableSendMessage(true);
            }
            action = StartingAction.None;
        }


        /// <summary>
        /// Returns ExecuteAckContinue only when both the first process-data byte and the first INFO
        /// byte are 0x01; for example 0x01 and 0x00 gives Execute. An empty or null array throws.
        /// </summary>
        private StartingAction checkAcktype(object ack)
        {
            if (((IMessage)ack).FieldPD[0] == 0x01 && ((IMessage)ack).FieldINFO[0] == 0x01)
                return StartingAction.ExecuteAckContinue;
            else
                return  StartingAction.Execute;
        }


        /// <summary>
        /// Logs a received execute message in its own colour. An ExecuteAck that checkAcktype
        /// classifies as ExecuteAckContinue is logged twice, the second time as an error row, and
        /// sending is enabled again.
        /// </summary>
        private void showExecuteCommand(object execute)
        {
            try
            {
                addObjectToListCommand(execute);
                this.Invoke((MethodInvoker)delegate
                {
                    IMessage r = (IMessage)execute;
                    // Text shared by most branches; the plain Execute branch and the fallback
                    // build the same text again.
                    string rstr = r.ToString(16, 16);
                    if (r.GetType() == typeof(ExecuteAck))
                        if (checkAcktype(r) == StartingAction.Execute)
                        {   
                            // The first else below belongs to this inner check, and the second
                            // else continues the type checks, so only ExecuteAck reaches
                            // checkAcktype.
                            buildListViewItem(listViewComunicationFlow, rstr, StartingAction.Execute, listViewComunicationFlow.Font, View.Details, true, ((Ack)r).TokenSpecifiedMessage.ColorCommand);
                        }
                        else
                        {
                            // Two rows: one labelled ExecuteAckContinue, then the same text
                            // prefixed "** ERROR **" and labelled Execute, both in the colour
                            // carried by the ack's specified message.
                            buildListViewItem(listViewComunicationFlow, rstr, StartingAction.ExecuteAckContinue, listViewComunicationFlow.Font, View.Details, true, ((Ack)r).TokenSpecifiedMessage.ColorCommand);
                            buildListViewItem(listViewComunicationFlow, string.Concat("** ERROR ** ", rstr), StartingAction.Execute, listViewComunicationFlow.Font, View.Details, true, ((Ack)r).TokenSpecifiedMessage.ColorCommand);
                            // Sending is enabled again so the user can continue after this ack.
                            EnableSendMessage(true);
                            // Ends the delegate only; the code after Invoke still runs and resets
                            // action.
                            return;
                        }
                    else if (r.GetType() == typeof(ExecuteNack))
                        buildListViewItem(listViewComunicationFlow, rstr, StartingAction.ExecuteNack, listViewComunicationFlow.Font, View.Details, true, ((Nack)r).TokenSpecifiedMessage.ColorCommand);
                    else if (r.GetType() == typeof(ExecuteInit))
                        buildListViewItem(listViewComunicationFlow, rstr, StartingAction.ExecuteInit, listViewComunicationFlow.Font, View.Details, true, Color.Black);
                    else if (r.GetType() == typeof(ExecuteTestVideo))
                        buildListViewItem(listViewComunicationFlow, rstr, StartingAction.ExecuteTestVideo, listViewComunicationFlow.Font, View.Details, true, Color.Black);
                    else if (r.GetType() == typeof(Execute))
                        buildListViewItem(listViewComunicationFlow, r.ToString(16, 16), StartingAction.Execute, listViewComunicationFlow.Font, View.Details, true);
                    else if (r.GetType() == typeof(ExecuteMuteVolume))
                        buildListViewItem(listViewComunicationFlow, rstr, StartingAction.ExecuteMuteVolume, listViewComunicationFlow.Font, View.Details, true, Color.Gold);
                    else
                        buildListViewItem(listViewComunicationFlow, r.ToString(16, 16), StartingAction.None, listViewComunicationFlow.Font, View.Details, true);
                });
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                // In this method EnableSendMessage in the catch goes through Invoke, so it runs on
                // the UI thread even when the message came from another thread.
                this.Invoke((MethodInvoker)delegate
                {
                    EnableSendMessage(true);
                });
            }
            action = StartingAction.None;
        }
        /// <summary>
        /// Logs any message the other show methods do not handle, labelled UnknownCommand.
        /// </summary>
        private void showUnknowCommand(object command)
        {
            try
            {
                addObjectToListCommand(command);
                this.Invoke((MethodInvoker)delegate
                {
                    IMessage r = (IMessage)command;
                    // The last argument is false, so the new row is not selected and any existing
                    // selection is cleared.
                    buildListViewItem(listViewComunicationFlow, r.ToString(16, 16), StartingAction.UnknownCommand, listViewComunicationFlow.Font, View.Details, false);
                });
            }
            catch (Exception ex)
            {
                showExceptionMessageBoxDialog(ex.Message, action);
                this.Invoke((MethodInvoker)delegate
                {
                    EnableSendMessage(true);
                });
            }
            action = StartingAction.None;
        }

        /// <summary>
        /// Shows the process-data bytes of a received AskObjectModel.
        /// </summary>
        private void SetValueProcessDataAskObjectModel(byte pd0, byte pd1)
        {
            // Writes the byte values as decimal text; for example 0x0C becomes "12".
            txtObjectModelN.Text = pd0.ToString();
            txtObjectModelX.Text = pd1.ToString();
        }

        /// <summary>
        /// Where the updater started by ExecuteMuteVolume writes: the log.
        /// </summary>
        private void textoutArg(string text)
        {
            // Stores the text first so the row added next takes it as its Tag, as the other
            // logging paths do.
            addObjectToListCommand(text);
            buildListViewItem(listViewComunicationFlow, text, StartingAction.None, listViewComunicationFlow.Font, View.Details, true);
        }

        /// <summary>
        /// Appends one object for the next list view row to use as its Tag.
        /// </summary>
        private void addObjectToListCommand(object obj)
        {
            // Null is not stored, so a row built after a null call takes the previous object as
            // its Tag.
            if (obj == null) return;
            // Recreates the list if it is null so Add never runs on a null list.
            if (listCommands == null) listCommands = new List<object>();
            listCommands.Add(obj);
        }

        /// <summary>
        /// Adds one log row with message text, action name and local time in the colour
        /// getForeColor gives for the current caption, then selects and scrolls to it. Nothing
        /// happens while CommandChk is unchecked.
        /// </summary>
        private void buildListViewItem(ListView lv, object valueItem, StartingAction action, Font f, View view, bool selectedItem)
        {
            // Rows are added only while this box is checked; the caller has already stored the
            // object either way.
            if (CommandChk.Checked)
            {
                string strResult = string.Empty;
                // Messages use their parameterless ToString; other values such as preformatted
                // strings are used as they are.
                if (valueItem is IMessage)
                    strResult = ((IMessage)valueItem).ToString();
                else strResult = valueItem.ToString();

                lv.View = view;
                // Enum.Format with "G" gives the member name, for example "AskCreate"; image index
                // 0 and a WhiteSmoke background are used for every row.
                ListViewItem lvItem = new ListViewItem(new string[] { strResult, 
                                                                  Enum.Format(typeof(StartingAction), action, "G"), 
                                                                  DateTime.Now.ToString() },
                                                                  0, getForeColor(action), Color.WhiteSmoke, f);

                // the object stored last is the one this row shows
                lvItem.Tag = listCommands.Count > 0 ? listCommands[listCommands.Count - 1] : null;
                lv.Items.Add(lvItem);
                // Columns are resized to their content after each add, so long frames stay
                // readable.
                lv.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
                // clear all selected items from listview
                clearSelectedItems(lv);
                // select actual items from listview
                if (selectedItem)
                {
                    lv.Select();
                    // The row just added is the last one, so it becomes the only selected row.
                    lv.Items[lv.Items.Count - 1].Selected = true;
                }
                // Scrolls so the new row is visible.
                lvItem.EnsureVisible();
                lv.Refresh();
            }
        }

        /// <summary>
        /// Same as the six-argument overload, but the caller picks the colour and a fourth column
        /// holds the frame as hex, taken from ToByteArray through Common.GetBytesToHexString.
        /// Values that are not messages leave that column empty.
        /// </summary>
        private void buildListViewItem(ListView lv, object valueItem, StartingAction action, Font f, View view, bool selectedItem, Color foreColorMessage)
        {

            if (CommandChk.Checked)
            {
                string strResult = string.Empty;
                string strResultAux = string.Empty;
                if (valueItem is IMessage)
                {
                    strResult = ((IMessage)valueItem).ToString();
                    // The hex column is filled only for messages; it shows the bytes of the frame,
                    // not the text above.
                    strResultAux = Common.GetBytesToHexString(((IMessage)valueItem).ToByteArray());
                }
                else strResult = valueItem.ToString();

                lv.View = view;
                // The row gets four cells, so the list view needs a fourth column such as clmFrame
                // for the hex text to show.
                ListViewItem lvItem = new ListViewItem(new string[] { strResult, 
                                                                  Enum.Format(typeof(StartingAction), action, "G"), 
                                                                  DateTime.Now.ToString(),
                                                                  strResultAux},
                                                                  0, foreColorMessage, Color.WhiteSmoke, f);

                // the object stored last is the one this row shows
                lvItem.Tag = listCommands.Count > 0 ? listCommands[listCommands.Count - 1] : null;
                lv.Items.Add(lvItem);
                lv.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
                // clear all selected items from listview
                clearSelectedItems(lv);
                // select actual items from listview
                if (selectedItem)
                {
                    lv.Select();
                    lv.Items[lv.Items.Count - 1].Selected = true;
                }
                lvItem.EnsureVisible();
                lv.Refresh();
            }
        }
        /// <summary>
        /// Deselects every selected row so the next selection leaves only the new row selected.
        /// </summary>
        private void clearSelectedItems(ListView lv)
        {
            foreach (ListViewItem itemLv in lv.SelectedItems)
            {
                itemLv.Selected = false;
            }
        }
        private void clearSelectedItems(ListView lv, bool thread)
        {
            foreach (ListViewItem itemLv in lv.SelectedItems)
            {
                itemLv.Selected = false;
            }
        }
        #endregion
    }
}
