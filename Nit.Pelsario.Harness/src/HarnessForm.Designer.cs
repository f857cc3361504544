using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Nit.Pelsario.Harness
{
    public partial class HarnessForm : Form
    {
        /// <summary>
        /// Builds both tabs; they share the send, search, close and validation handlers.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(HarnessForm));
            this.pnlLogo = new Panel();
            this.lblLog = new Label();
            this.grbWorkAs = new GroupBox();
            this.rdoSimulator = new RadioButton();
            this.rdoHarness = new RadioButton();
            this.grbPort = new GroupBox();
            this.rdoETH = new RadioButton();
            this.rdoUSB = new RadioButton();
            this.rdoCOM = new RadioButton();
            this.pnlImage = new Panel();
            this.splitCntrMain = new SplitContainer();
            this.splitCntrInfoComunication = new SplitContainer();
            this.listViewComunicationFlow = new ListView();
            this.clmCommand = new ColumnHeader();
            this.clmAction = new ColumnHeader();
            this.clmDateTime = new ColumnHeader();
            this.clmFrame = new ColumnHeader();
            this.splitCntrInfoChild = new SplitContainer();
            this.propGridInfo = new PropertyGrid();
            this.btnClearListObject = new Button();
            this.tabCntrHS = new TabControl();
            this.tabpgHarnessClient = new TabPage();
            this.pnlCH = new Panel();
            this.CommandChk = new CheckBox();
            this.VersionLbl = new Label();
            this.MessageChk = new CheckBox();
            this.txtRetryHC = new TextBox();
            this.btnwriteTextualMsgHC = new Button();
            this.lblTextualMessage = new Label();
            this.txtTextualMessage = new TextBox();
            this.lblSendMaxByte = new Label();
            this.txtSendMaxByteHC = new TextBox();
            this.chkRetryCmdHC = new CheckBox();
            this.btnStartSessionHC = new Button();
            this.chkCloseCommSectionHC = new CheckBox();
            this.grbGeneralCommandHc = new GroupBox();
            this.btnSendGeneraMsgHc = new Button();
            this.lblInfoHc = new Label();
            this.lblPDHc = new Label();
            this.lblFCHc = new Label();
            this.lblFTHc = new Label();
            this.txtINFOHc = new TextBox();
            this.txtPDHc = new TextBox();
            this.txtFCHc = new TextBox();
            this.txtFTHc = new TextBox();
            this.chkAutomaticAck = new CheckBox();
            this.lblSelectedCommandHC = new Label();
            this.lblSelectedObject = new Label();
            this.pboxIcon = new PictureBox();
            this.btnSendMessageHC = new Button();
            this.propGridCommandHC = new PropertyGrid();
            this.lstboxCommandsHC = new ListBox();
            this.lblBrowse = new Label();
            this.btnBrowseFor = new Button();
            this.txtBrowseHC = new TextBox();
            this.lblCommands = new Label();
            this.label10 = new Label();
            this.lblCationNosbaFileHC = new Label();
            this.btnCloseCommHC = new Button();
            this.cmbPortHC = new ComboBox();
            this.btnOpenCommHC = new Button();
            this.btnSearchFileHC = new Button();
            this.txtXmlFileNameHC = new TextBox();
            this.groupBox1 = new GroupBox();
            this.btnDevValid = new Button();
            this.lblActualStep = new Label();
            this.btnDevIdent = new Button();
            this.lblStep = new Label();
            this.progrBarFW = new ProgressBar();
            this.label1 = new Label();
            this.btnFwUpgrade = new Button();
            this.txtBrowseFW = new TextBox();
            this.btnBrowseFW = new Button();
            this.tabpgDeviceSimulator = new TabPage();
            this.pnlSimulatorH = new Panel();
            this.txtRetryHS = new TextBox();
            this.lblSendMaxByteHS = new Label();
            this.txtSendMaxByteHS = new TextBox();
            this.chkRetryCmdHS = new CheckBox();
            this.btnStartSessionHS = new Button();
            this.chkCloseCommSectionHS = new CheckBox();
            this.chkAutomaticAckHS = new CheckBox();
            this.grbGeneralCommandHs = new GroupBox();
            this.btnSendGeneraMsgHs = new Button();
            this.lblInfoHs = new Label();
            this.lblPDHs = new Label();
            this.lblFCHs = new Label();
            this.lblFTHs = new Label();
            this.txtInfoHs = new TextBox();
            this.txtPDHs = new TextBox();
            this.txtFCHs = new TextBox();
            this.txtFTHs = new TextBox();
            this.lblSelectedCommandHS = new Label();
            this.btnSendMessageHS = new Button();
            this.propGridCommandHS = new PropertyGrid();
            this.lstboxCommandsHS = new ListBox();
            this.label14 = new Label();
            this.btnCloseCommHS = new Button();
            this.lblCationNosbaFileHS = new Label();
            this.btnSearchFileHS = new Button();
            this.txtXmlFileNameHS = new TextBox();
            this.label13 = new Label();
            this.cmbPortHS = new ComboBox();
            this.btnOpenCommHS = new Button();
            this.openFileDialog = new OpenFileDialog();
            this.SessionCmdNumLbl = new Label();
            this.pnlLogo.SuspendLayout();
            this.grbWorkAs.SuspendLayout();
            this.grbPort.SuspendLayout();
            this.splitCntrMain.Panel1.SuspendLayout();
            this.splitCntrMain.Panel2.SuspendLayout();
            this.splitCntrMain.SuspendLayout();
            this.splitCntrInfoComunication.Panel1.SuspendLayout();
            this.splitCntrInfoComunication.Panel2.SuspendLayout();
            this.splitCntrInfoComunication.SuspendLayout();
            this.splitCntrInfoChild.Panel1.SuspendLayout();
            this.splitCntrInfoChild.Panel2.SuspendLayout();
            this.splitCntrInfoChild.SuspendLayout();
            this.tabCntrHS.SuspendLayout();
            this.tabpgHarnessClient.SuspendLayout();
            this.pnlCH.SuspendLayout();
            this.grbGeneralCommandHc.SuspendLayout();
            ((ISupportInitialize)(this.pboxIcon)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.tabpgDeviceSimulator.SuspendLayout();
            this.pnlSimulatorH.SuspendLayout();
            this.grbGeneralCommandHs.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlLogo
            // 
            this.pnlLogo.BackgroundImage = ((Image)(resources.GetObject("pnlLogo.BackgroundImage")));
            this.pnlLogo.Controls.Add(this.lblLog);
            this.pnlLogo.Controls.Add(this.grbWorkAs);
            this.pnlLogo.Controls.Add(this.grbPort);
            this.pnlLogo.Controls.Add(this.pnlImage);
            this.pnlLogo.Dock = DockStyle.Top;
            this.pnlLogo.Location = new Point(0, 0);
            this.pnlLogo.Name = "pnlLogo";
            this.pnlLogo.Size = new Size(1084, 47);
            this.pnlLogo.TabIndex = 0;
            // 
            // lblLog
            // 
            this.lblLog.AutoSize = true;
            this.lblLog.BackColor = Color.Transparent;
            this.lblLog.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblLog.ForeColor = Color.White;
            this.lblLog.Location = new Point(1075, 17);
            this.lblLog.Name = "lblLog";
            this.lblLog.Size = new Size(31, 15);
            this.lblLog.TabIndex = 3;
            this.lblLog.Text = "Log";
            // 
            // grbWorkAs
            // 
            this.grbWorkAs.BackColor = Color.Transparent;
            this.grbWorkAs.Controls.Add(this.rdoSimulator);
            this.grbWorkAs.Controls.Add(this.rdoHarness);
            this.grbWorkAs.Enabled = false;
            this.grbWorkAs.ForeColor = Color.White;
            this.grbWorkAs.Location = new Point(900, 3);
            this.grbWorkAs.Name = "grbWorkAs";
            this.grbWorkAs.Size = new Size(156, 41);
            this.grbWorkAs.TabIndex = 2;
            this.grbWorkAs.TabStop = false;
            this.grbWorkAs.Text = "Working as";
            this.grbWorkAs.Visible = false;
            // 
            // rdoSimulator
            // 
            this.rdoSimulator.AutoSize = true;
            this.rdoSimulator.Location = new Point(78, 16);
            this.rdoSimulator.Name = "rdoSimulator";
            this.rdoSimulator.Size = new Size(68, 17);
            this.rdoSimulator.TabIndex = 1;
            this.rdoSimulator.Text = "Simulator";
            this.rdoSimulator.UseVisualStyleBackColor = true;
            // 
            // rdoHarness
            // 
            this.rdoHarness.AutoSize = true;
            this.rdoHarness.Checked = true;
            this.rdoHarness.Location = new Point(10, 16);
            this.rdoHarness.Name = "rdoHarness";
            this.rdoHarness.Size = new Size(64, 17);
            this.rdoHarness.TabIndex = 0;
            this.rdoHarness.TabStop = true;
            this.rdoHarness.Text = "Harness";
            this.rdoHarness.UseVisualStyleBackColor = true;
            // 
            // grbPort
            // 
            this.grbPort.BackColor = Color.Transparent;
            this.grbPort.Controls.Add(this.rdoETH);
            this.grbPort.Controls.Add(this.rdoUSB);
            this.grbPort.Controls.Add(this.rdoCOM);
            this.grbPort.Enabled = false;
            this.grbPort.ForeColor = Color.White;
            this.grbPort.Location = new Point(717, 3);
            this.grbPort.Name = "grbPort";
            this.grbPort.Size = new Size(177, 41);
            this.grbPort.TabIndex = 1;
            this.grbPort.TabStop = false;
            this.grbPort.Text = "Comunication";
            this.grbPort.Visible = false;
            // 
            // rdoETH
            // 
            this.rdoETH.AutoSize = true;
            this.rdoETH.Location = new Point(118, 16);
            this.rdoETH.Name = "rdoETH";
            this.rdoETH.Size = new Size(47, 17);
            this.rdoETH.TabIndex = 2;
            this.rdoETH.Text = "ETH";
            this.rdoETH.UseVisualStyleBackColor = true;
            // 
            // rdoUSB
            // 
            this.rdoUSB.AutoSize = true;
            this.rdoUSB.Location = new Point(65, 16);
            this.rdoUSB.Name = "rdoUSB";
            this.rdoUSB.Size = new Size(47, 17);
            this.rdoUSB.TabIndex = 1;
            this.rdoUSB.Text = "USB";
            this.rdoUSB.UseVisualStyleBackColor = true;
            // 
            // rdoCOM
            // 
            this.rdoCOM.AutoSize = true;
            this.rdoCOM.Checked = true;
            this.rdoCOM.Location = new Point(10, 16);
            this.rdoCOM.Name = "rdoCOM";
            this.rdoCOM.Size = new Size(49, 17);
            this.rdoCOM.TabIndex = 0;
            this.rdoCOM.TabStop = true;
            this.rdoCOM.Text = "COM";
            this.rdoCOM.UseVisualStyleBackColor = true;
            // 
            // pnlImage
            // 
            this.pnlImage.BackColor = Color.Transparent;
            this.pnlImage.BackgroundImage = ((Image)(resources.GetObject("pnlImage.BackgroundImage")));
            this.pnlImage.Dock = DockStyle.Left;
            this.pnlImage.Location = new Point(0, 0);
            this.pnlImage.Name = "pnlImage";
            this.pnlImage.Size = new Size(98, 47);
            this.pnlImage.TabIndex = 0;
            // 
            // splitCntrMain
            // 
            this.splitCntrMain.Dock = DockStyle.Fill;
            this.splitCntrMain.Location = new Point(0, 47);
            this.splitCntrMain.Name = "splitCntrMain";
            this.splitCntrMain.Orientation = Orientation.Horizontal;
            this.splitCntrMain.Panel1.AutoScroll = true;
            this.splitCntrMain.Panel1.Controls.Add(this.splitCntrInfoComunication);
            this.splitCntrMain.Panel2.AutoScroll = true;
            this.splitCntrMain.Panel2.Controls.Add(this.tabCntrHS);
            this.splitCntrMain.Size = new Size(1084, 691);
            this.splitCntrMain.SplitterDistance = 232;
            this.splitCntrMain.TabIndex = 1;
            // 
            // splitCntrInfoComunication
            // 
            this.splitCntrInfoComunication.Dock = DockStyle.Fill;
            this.splitCntrInfoComunication.Location = new Point(0, 0);
            this.splitCntrInfoComunication.Name = "splitCntrInfoComunication";
            this.splitCntrInfoComunication.Panel1.Controls.Add(this.listViewComunicationFlow);
            this.splitCntrInfoComunication.Panel2.Controls.Add(this.splitCntrInfoChild);
            this.splitCntrInfoComunication.Size = new Size(1084, 232);
            this.splitCntrInfoComunication.SplitterDistance = 589;
            this.splitCntrInfoComunication.TabIndex = 0;
            // 
            // listViewComunicationFlow
            // 
            this.listViewComunicationFlow.Columns.AddRange(new ColumnHeader[] {
            this.clmCommand,
            this.clmAction,
            this.clmDateTime,
            this.clmFrame});
            this.listViewComunicationFlow.Dock = DockStyle.Fill;
            this.listViewComunicationFlow.FullRowSelect = true;
            this.listViewComunicationFlow.Location = new Point(0, 0);
            this.listViewComunicationFlow.MultiSelect = false;
            this.listViewComunicationFlow.Name = "listViewComunicationFlow";
            this.listViewComunicationFlow.Size = new Size(589, 232);
            this.listViewComunicationFlow.TabIndex = 0;
            this.listViewComunicationFlow.UseCompatibleStateImageBehavior = false;
            this.listViewComunicationFlow.View = View.Details;
            this.listViewComunicationFlow.ItemSelectionChanged += new ListViewItemSelectionChangedEventHandler(this.listViewComunicationFlow_ItemSelectionChanged);
            // 
            // clmCommand
            // 
            this.clmCommand.Text = "Commands";
            this.clmCommand.Width = 270;
            // 
            // clmAction
            // 
            this.clmAction.Text = "Action";
            this.clmAction.Width = 109;
            // 
            // clmDateTime
            // 
            this.clmDateTime.Text = "Date time";
            this.clmDateTime.Width = 98;
            // 
            // clmFrame
            // 
            this.clmFrame.Text = "Frame";
            // 
            // splitCntrInfoChild
            // 
            this.splitCntrInfoChild.Dock = DockStyle.Fill;
            this.splitCntrInfoChild.Location = new Point(0, 0);
            this.splitCntrInfoChild.Name = "splitCntrInfoChild";
            this.splitCntrInfoChild.Panel1.AutoScroll = true;
            this.splitCntrInfoChild.Panel1.Controls.Add(this.propGridInfo);
            this.splitCntrInfoChild.Panel2.AutoScroll = true;
            this.splitCntrInfoChild.Panel2.Controls.Add(this.btnClearListObject);
            this.splitCntrInfoChild.Size = new Size(491, 232);
            this.splitCntrInfoChild.SplitterDistance = 397;
            this.splitCntrInfoChild.TabIndex = 0;
            // 
            // propGridInfo
            // 
            this.propGridInfo.Dock = DockStyle.Fill;
            this.propGridInfo.HelpVisible = false;
            this.propGridInfo.Location = new Point(0, 0);
            this.propGridInfo.Name = "propGridInfo";
            this.propGridInfo.PropertySort = PropertySort.NoSort;
            this.propGridInfo.Size = new Size(397, 232);
            this.propGridInfo.TabIndex = 0;
            this.propGridInfo.ToolbarVisible = false;
            this.propGridInfo.Click += new EventHandler(this.propGridInfo_Click);
            // 
            // btnClearListObject
            // 
            this.btnClearListObject.BackColor = Color.Coral;
            this.btnClearListObject.ForeColor = Color.Transparent;
            this.btnClearListObject.Location = new Point(13, 6);
            this.btnClearListObject.Name = "btnClearListObject";
            this.btnClearListObject.Size = new Size(69, 22);
            this.btnClearListObject.TabIndex = 19;
            this.btnClearListObject.Text = "Clear List";
            this.btnClearListObject.UseVisualStyleBackColor = false;
            this.btnClearListObject.Click += new EventHandler(this.btnClearListObject_Click);
            // 
            // tabCntrHS
            // 
            this.tabCntrHS.Controls.Add(this.tabpgHarnessClient);
            this.tabCntrHS.Controls.Add(this.tabpgDeviceSimulator);
            this.tabCntrHS.Dock = DockStyle.Fill;
            this.tabCntrHS.Location = new Point(0, 0);
            this.tabCntrHS.Name = "tabCntrHS";
            this.tabCntrHS.SelectedIndex = 0;
            this.tabCntrHS.Size = new Size(1084, 455);
            this.tabCntrHS.TabIndex = 0;
            this.tabCntrHS.Selecting += new TabControlCancelEventHandler(this.tabCntrHS_Selecting);
            // 
            // tabpgHarnessClient
            // 
            this.tabpgHarnessClient.BackColor = Color.Gray;
            this.tabpgHarnessClient.Controls.Add(this.pnlCH);
            this.tabpgHarnessClient.Location = new Point(4, 22);
            this.tabpgHarnessClient.Name = "tabpgHarnessClient";
            this.tabpgHarnessClient.Padding = new Padding(3);
            this.tabpgHarnessClient.Size = new Size(1076, 429);
            this.tabpgHarnessClient.TabIndex = 2;
            this.tabpgHarnessClient.Text = CAPTION_HARNESS;
            this.tabpgHarnessClient.UseVisualStyleBackColor = true;
            // 
            // pnlCH
            // 
            this.pnlCH.AutoScroll = true;
            this.pnlCH.BackColor = Color.Gray;
            this.pnlCH.Controls.Add(this.SessionCmdNumLbl);
            this.pnlCH.Controls.Add(this.CommandChk);
            this.pnlCH.Controls.Add(this.VersionLbl);
            this.pnlCH.Controls.Add(this.MessageChk);
            this.pnlCH.Controls.Add(this.txtRetryHC);
            this.pnlCH.Controls.Add(this.btnwriteTextualMsgHC);
            this.pnlCH.Controls.Add(this.lblTextualMessage);
            this.pnlCH.Controls.Add(this.txtTextualMessage);
            this.pnlCH.Controls.Add(this.lblSendMaxByte);
            this.pnlCH.Controls.Add(this.txtSendMaxByteHC);
            this.pnlCH.Controls.Add(this.chkRetryCmdHC);
            this.pnlCH.Controls.Add(this.btnStartSessionHC);
            this.pnlCH.Controls.Add(this.chkCloseCommSectionHC);
            this.pnlCH.Controls.Add(this.grbGeneralCommandHc);
            this.pnlCH.Controls.Add(this.chkAutomaticAck);
            this.pnlCH.Controls.Add(this.lblSelectedCommandHC);
            this.pnlCH.Controls.Add(this.lblSelectedObject);
            this.pnlCH.Controls.Add(this.pboxIcon);
            this.pnlCH.Controls.Add(this.btnSendMessageHC);
            this.pnlCH.Controls.Add(this.propGridCommandHC);
            this.pnlCH.Controls.Add(this.lstboxCommandsHC);
            this.pnlCH.Controls.Add(this.lblBrowse);
            this.pnlCH.Controls.Add(this.btnBrowseFor);
            this.pnlCH.Controls.Add(this.txtBrowseHC);
            this.pnlCH.Controls.Add(this.lblCommands);
            this.pnlCH.Controls.Add(this.label10);
            this.pnlCH.Controls.Add(this.lblCationNosbaFileHC);
            this.pnlCH.Controls.Add(this.btnCloseCommHC);
            this.pnlCH.Controls.Add(this.cmbPortHC);
            this.pnlCH.Controls.Add(this.btnOpenCommHC);
            this.pnlCH.Controls.Add(this.btnSearchFileHC);
            this.pnlCH.Controls.Add(this.txtXmlFileNameHC);
            this.pnlCH.Controls.Add(this.groupBox1);
            this.pnlCH.Dock = DockStyle.Fill;
            this.pnlCH.ForeColor = Color.White;
            this.pnlCH.Location = new Point(3, 3);
            this.pnlCH.Name = "pnlCH";
            this.pnlCH.Size = new Size(1070, 423);
            this.pnlCH.TabIndex = 0;
            // 
            // CommandChk
            // 
            this.CommandChk.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Left)));
            this.CommandChk.AutoSize = true;
            this.CommandChk.BackColor = Color.Transparent;
            this.CommandChk.Checked = true;
            this.CommandChk.CheckState = CheckState.Checked;
            this.CommandChk.FlatAppearance.BorderColor = Color.White;
            this.CommandChk.FlatAppearance.BorderSize = 5;
            this.CommandChk.Location = new Point(141, 383);
            this.CommandChk.Name = "CommandChk";
            this.CommandChk.Size = new Size(87, 17);
            this.CommandChk.TabIndex = 50;
            this.CommandChk.Text = "Show frames";
            this.CommandChk.UseVisualStyleBackColor = false;
            // 
            // VersionLbl
            // 
            this.VersionLbl.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Left)));
            this.VersionLbl.AutoSize = true;
            this.VersionLbl.Location = new Point(3, 407);
            this.VersionLbl.Name = "VersionLbl";
            this.VersionLbl.Size = new Size(122, 13);
            this.VersionLbl.TabIndex = 49;
            this.VersionLbl.Text = "Harness version: 0.0.0.0";
            // 
            // MessageChk
            // 
            this.MessageChk.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Left)));
            this.MessageChk.AutoSize = true;
            this.MessageChk.BackColor = Color.Transparent;
            this.MessageChk.FlatAppearance.BorderColor = Color.White;
            this.MessageChk.FlatAppearance.BorderSize = 5;
            this.MessageChk.Location = new Point(6, 383);
            this.MessageChk.Name = "MessageChk";
            this.MessageChk.Size = new Size(129, 17);
            this.MessageChk.TabIndex = 48;
            this.MessageChk.Text = "Show message boxes";
            this.MessageChk.UseVisualStyleBackColor = false;
            // 
            // txtRetryHC
            // 
            this.txtRetryHC.Location = new Point(706, 57);
            this.txtRetryHC.Name = "txtRetryHC";
            this.txtRetryHC.Size = new Size(41, 20);
            this.txtRetryHC.TabIndex = 10;
            this.txtRetryHC.Text = "0";
            this.txtRetryHC.KeyPress += new KeyPressEventHandler(this.txtRetryHC_KeyPress);
            this.txtRetryHC.Validating += new CancelEventHandler(this.txtRetry_Validating);
            // 
            // btnwriteTextualMsgHC
            // 
            this.btnwriteTextualMsgHC.BackColor = Color.Coral;
            this.btnwriteTextualMsgHC.Location = new Point(691, 97);
            this.btnwriteTextualMsgHC.Name = "btnwriteTextualMsgHC";
            this.btnwriteTextualMsgHC.Size = new Size(78, 22);
            this.btnwriteTextualMsgHC.TabIndex = 41;
            this.btnwriteTextualMsgHC.Text = "Write Text";
            this.btnwriteTextualMsgHC.UseVisualStyleBackColor = false;
            this.btnwriteTextualMsgHC.Click += new EventHandler(this.btnwriteTextualMsgHC_Click);
            // 
            // lblTextualMessage
            // 
            this.lblTextualMessage.AutoSize = true;
            this.lblTextualMessage.Location = new Point(547, 83);
            this.lblTextualMessage.Name = "lblTextualMessage";
            this.lblTextualMessage.Size = new Size(88, 13);
            this.lblTextualMessage.TabIndex = 40;
            this.lblTextualMessage.Text = "Textual Message";
            // 
            // txtTextualMessage
            // 
            this.txtTextualMessage.Location = new Point(546, 99);
            this.txtTextualMessage.Multiline = true;
            this.txtTextualMessage.Name = "txtTextualMessage";
            this.txtTextualMessage.ReadOnly = true;
            this.txtTextualMessage.ScrollBars = ScrollBars.Both;
            this.txtTextualMessage.Size = new Size(143, 69);
            this.txtTextualMessage.TabIndex = 39;
            // 
            // lblSendMaxByte
            // 
            this.lblSendMaxByte.AutoSize = true;
            this.lblSendMaxByte.Location = new Point(757, 59);
            this.lblSendMaxByte.Name = "lblSendMaxByte";
            this.lblSendMaxByte.Size = new Size(88, 13);
            this.lblSendMaxByte.TabIndex = 38;
            this.lblSendMaxByte.Text = "Max byte to send";
            // 
            // txtSendMaxByteHC
            // 
            this.txtSendMaxByteHC.Location = new Point(845, 57);
            this.txtSendMaxByteHC.Name = "txtSendMaxByteHC";
            this.txtSendMaxByteHC.Size = new Size(81, 20);
            this.txtSendMaxByteHC.TabIndex = 11;
            this.txtSendMaxByteHC.KeyPress += new KeyPressEventHandler(this.txtSendMaxByte_KeyPress);
            // 
            // chkRetryCmdHC
            // 
            this.chkRetryCmdHC.AutoSize = true;
            this.chkRetryCmdHC.BackColor = Color.Transparent;
            this.chkRetryCmdHC.CheckAlign = ContentAlignment.MiddleRight;
            this.chkRetryCmdHC.FlatAppearance.BorderColor = Color.White;
            this.chkRetryCmdHC.FlatAppearance.BorderSize = 5;
            this.chkRetryCmdHC.Location = new Point(649, 57);
            this.chkRetryCmdHC.Name = "chkRetryCmdHC";
            this.chkRetryCmdHC.Size = new Size(51, 17);
            this.chkRetryCmdHC.TabIndex = 23;
            this.chkRetryCmdHC.Text = "Retry";
            this.chkRetryCmdHC.UseVisualStyleBackColor = false;
            this.chkRetryCmdHC.CheckedChanged += new EventHandler(this.chkRetryCmdHC_CheckedChanged);
            // 
            // btnStartSessionHC
            // 
            this.btnStartSessionHC.BackColor = Color.Coral;
            this.btnStartSessionHC.Location = new Point(578, 23);
            this.btnStartSessionHC.Name = "btnStartSessionHC";
            this.btnStartSessionHC.Size = new Size(117, 22);
            this.btnStartSessionHC.TabIndex = 4;
            this.btnStartSessionHC.Text = "Start Session";
            this.btnStartSessionHC.UseVisualStyleBackColor = false;
            this.btnStartSessionHC.Click += new EventHandler(this.btnStartSessionHC_Click);
            // 
            // chkCloseCommSectionHC
            // 
            this.chkCloseCommSectionHC.AutoSize = true;
            this.chkCloseCommSectionHC.CheckAlign = ContentAlignment.MiddleRight;
            this.chkCloseCommSectionHC.Location = new Point(701, 25);
            this.chkCloseCommSectionHC.Name = "chkCloseCommSectionHC";
            this.chkCloseCommSectionHC.Size = new Size(221, 17);
            this.chkCloseCommSectionHC.TabIndex = 5;
            this.chkCloseCommSectionHC.Text = "Close communication after create session";
            this.chkCloseCommSectionHC.TextAlign = ContentAlignment.TopLeft;
            this.chkCloseCommSectionHC.UseVisualStyleBackColor = true;
            // 
            // grbGeneralCommandHc
            // 
            this.grbGeneralCommandHc.Controls.Add(this.btnSendGeneraMsgHc);
            this.grbGeneralCommandHc.Controls.Add(this.lblInfoHc);
            this.grbGeneralCommandHc.Controls.Add(this.lblPDHc);
            this.grbGeneralCommandHc.Controls.Add(this.lblFCHc);
            this.grbGeneralCommandHc.Controls.Add(this.lblFTHc);
            this.grbGeneralCommandHc.Controls.Add(this.txtINFOHc);
            this.grbGeneralCommandHc.Controls.Add(this.txtPDHc);
            this.grbGeneralCommandHc.Controls.Add(this.txtFCHc);
            this.grbGeneralCommandHc.Controls.Add(this.txtFTHc);
            this.grbGeneralCommandHc.ForeColor = Color.White;
            this.grbGeneralCommandHc.Location = new Point(826, 103);
            this.grbGeneralCommandHc.Name = "grbGeneralCommandHc";
            this.grbGeneralCommandHc.Size = new Size(240, 201);
            this.grbGeneralCommandHc.TabIndex = 12;
            this.grbGeneralCommandHc.TabStop = false;
            this.grbGeneralCommandHc.Text = "General Command";
            // 
            // btnSendGeneraMsgHc
            // 
            this.btnSendGeneraMsgHc.BackColor = Color.Coral;
            this.btnSendGeneraMsgHc.Location = new Point(124, 173);
            this.btnSendGeneraMsgHc.Name = "btnSendGeneraMsgHc";
            this.btnSendGeneraMsgHc.Size = new Size(110, 22);
            this.btnSendGeneraMsgHc.TabIndex = 17;
            this.btnSendGeneraMsgHc.Text = "Send Message";
            this.btnSendGeneraMsgHc.UseVisualStyleBackColor = false;
            this.btnSendGeneraMsgHc.Click += new EventHandler(this.btnSendGeneralCmdHc_Click);
            // 
            // lblInfoHc
            // 
            this.lblInfoHc.AutoSize = true;
            this.lblInfoHc.Location = new Point(6, 98);
            this.lblInfoHc.Name = "lblInfoHc";
            this.lblInfoHc.Size = new Size(32, 13);
            this.lblInfoHc.TabIndex = 39;
            this.lblInfoHc.Text = "INFO";
            // 
            // lblPDHc
            // 
            this.lblPDHc.AutoSize = true;
            this.lblPDHc.Location = new Point(8, 72);
            this.lblPDHc.Name = "lblPDHc";
            this.lblPDHc.Size = new Size(22, 13);
            this.lblPDHc.TabIndex = 38;
            this.lblPDHc.Text = "PD";
            // 
            // lblFCHc
            // 
            this.lblFCHc.AutoSize = true;
            this.lblFCHc.Location = new Point(8, 47);
            this.lblFCHc.Name = "lblFCHc";
            this.lblFCHc.Size = new Size(20, 13);
            this.lblFCHc.TabIndex = 37;
            this.lblFCHc.Text = "FC";
            // 
            // lblFTHc
            // 
            this.lblFTHc.AutoSize = true;
            this.lblFTHc.Location = new Point(8, 19);
            this.lblFTHc.Name = "lblFTHc";
            this.lblFTHc.Size = new Size(20, 13);
            this.lblFTHc.TabIndex = 36;
            this.lblFTHc.Text = "FT";
            // 
            // txtINFOHc
            // 
            this.txtINFOHc.Location = new Point(44, 95);
            this.txtINFOHc.Multiline = true;
            this.txtINFOHc.Name = "txtINFOHc";
            this.txtINFOHc.ScrollBars = ScrollBars.Both;
            this.txtINFOHc.Size = new Size(190, 72);
            this.txtINFOHc.TabIndex = 16;
            this.txtINFOHc.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // txtPDHc
            // 
            this.txtPDHc.Location = new Point(44, 68);
            this.txtPDHc.MaxLength = 14;
            this.txtPDHc.Name = "txtPDHc";
            this.txtPDHc.Size = new Size(113, 20);
            this.txtPDHc.TabIndex = 15;
            this.txtPDHc.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // txtFCHc
            // 
            this.txtFCHc.Location = new Point(44, 44);
            this.txtFCHc.MaxLength = 4;
            this.txtFCHc.Name = "txtFCHc";
            this.txtFCHc.Size = new Size(113, 20);
            this.txtFCHc.TabIndex = 14;
            this.txtFCHc.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // txtFTHc
            // 
            this.txtFTHc.Location = new Point(44, 18);
            this.txtFTHc.MaxLength = 2;
            this.txtFTHc.Name = "txtFTHc";
            this.txtFTHc.Size = new Size(113, 20);
            this.txtFTHc.TabIndex = 13;
            this.txtFTHc.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // chkAutomaticAck
            // 
            this.chkAutomaticAck.AutoSize = true;
            this.chkAutomaticAck.BackColor = Color.Transparent;
            this.chkAutomaticAck.CheckAlign = ContentAlignment.MiddleRight;
            this.chkAutomaticAck.FlatAppearance.BorderColor = Color.White;
            this.chkAutomaticAck.FlatAppearance.BorderSize = 5;
            this.chkAutomaticAck.Location = new Point(546, 57);
            this.chkAutomaticAck.Name = "chkAutomaticAck";
            this.chkAutomaticAck.Size = new Size(95, 17);
            this.chkAutomaticAck.TabIndex = 9;
            this.chkAutomaticAck.Text = "Automatic Ack";
            this.chkAutomaticAck.UseVisualStyleBackColor = false;
            // 
            // lblSelectedCommandHC
            // 
            this.lblSelectedCommandHC.AutoSize = true;
            this.lblSelectedCommandHC.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblSelectedCommandHC.ForeColor = Color.Gainsboro;
            this.lblSelectedCommandHC.Location = new Point(264, 55);
            this.lblSelectedCommandHC.Name = "lblSelectedCommandHC";
            this.lblSelectedCommandHC.Size = new Size(61, 13);
            this.lblSelectedCommandHC.TabIndex = 36;
            this.lblSelectedCommandHC.Text = "Command";
            // 
            // lblSelectedObject
            // 
            this.lblSelectedObject.AutoSize = true;
            this.lblSelectedObject.Location = new Point(544, 213);
            this.lblSelectedObject.Name = "lblSelectedObject";
            this.lblSelectedObject.Size = new Size(73, 13);
            this.lblSelectedObject.TabIndex = 35;
            this.lblSelectedObject.Text = "Selected Icon";
            this.lblSelectedObject.Visible = false;
            // 
            // pboxIcon
            // 
            this.pboxIcon.BorderStyle = BorderStyle.FixedSingle;
            this.pboxIcon.Location = new Point(548, 230);
            this.pboxIcon.Name = "pboxIcon";
            this.pboxIcon.Size = new Size(87, 85);
            this.pboxIcon.SizeMode = PictureBoxSizeMode.Zoom;
            this.pboxIcon.TabIndex = 34;
            this.pboxIcon.TabStop = false;
            // 
            // btnSendMessageHC
            // 
            this.btnSendMessageHC.BackColor = Color.Coral;
            this.btnSendMessageHC.Location = new Point(932, 57);
            this.btnSendMessageHC.Name = "btnSendMessageHC";
            this.btnSendMessageHC.Size = new Size(117, 22);
            this.btnSendMessageHC.TabIndex = 8;
            this.btnSendMessageHC.Text = "Send Command";
            this.btnSendMessageHC.UseVisualStyleBackColor = false;
            this.btnSendMessageHC.Click += new EventHandler(this.btnSendMessage_Click);
            // 
            // propGridCommandHC
            // 
            this.propGridCommandHC.HelpVisible = false;
            this.propGridCommandHC.Location = new Point(264, 72);
            this.propGridCommandHC.Name = "propGridCommandHC";
            this.propGridCommandHC.PropertySort = PropertySort.NoSort;
            this.propGridCommandHC.Size = new Size(275, 226);
            this.propGridCommandHC.TabIndex = 7;
            this.propGridCommandHC.ToolbarVisible = false;
            this.propGridCommandHC.PropertyValueChanged += new PropertyValueChangedEventHandler(this.propGridCommandHC_PropertyValueChanged);
            // 
            // lstboxCommandsHC
            // 
            this.lstboxCommandsHC.FormattingEnabled = true;
            this.lstboxCommandsHC.Location = new Point(3, 72);
            this.lstboxCommandsHC.Name = "lstboxCommandsHC";
            this.lstboxCommandsHC.Size = new Size(255, 225);
            this.lstboxCommandsHC.TabIndex = 6;
            this.lstboxCommandsHC.SelectedValueChanged += new EventHandler(this.lstboxCommands_SelectedValueChanged);
            // 
            // lblBrowse
            // 
            this.lblBrowse.AutoSize = true;
            this.lblBrowse.Location = new Point(545, 171);
            this.lblBrowse.Name = "lblBrowse";
            this.lblBrowse.Size = new Size(90, 13);
            this.lblBrowse.TabIndex = 31;
            this.lblBrowse.Text = "Browse for files ...";
            // 
            // btnBrowseFor
            // 
            this.btnBrowseFor.BackColor = Color.Coral;
            this.btnBrowseFor.Location = new Point(786, 186);
            this.btnBrowseFor.Name = "btnBrowseFor";
            this.btnBrowseFor.Size = new Size(28, 23);
            this.btnBrowseFor.TabIndex = 11;
            this.btnBrowseFor.Text = "...";
            this.btnBrowseFor.UseVisualStyleBackColor = false;
            this.btnBrowseFor.Click += new EventHandler(this.btnBrowseFor_Click);
            // 
            // txtBrowseHC
            // 
            this.txtBrowseHC.Location = new Point(545, 188);
            this.txtBrowseHC.Name = "txtBrowseHC";
            this.txtBrowseHC.ReadOnly = true;
            this.txtBrowseHC.Size = new Size(239, 20);
            this.txtBrowseHC.TabIndex = 29;
            // 
            // lblCommands
            // 
            this.lblCommands.AutoSize = true;
            this.lblCommands.Location = new Point(3, 55);
            this.lblCommands.Name = "lblCommands";
            this.lblCommands.Size = new Size(59, 13);
            this.lblCommands.TabIndex = 28;
            this.lblCommands.Text = "Commands";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new Point(337, 7);
            this.label10.Name = "label10";
            this.label10.Size = new Size(26, 13);
            this.label10.TabIndex = 26;
            this.label10.Text = "Port";
            // 
            // lblCationNosbaFileHC
            // 
            this.lblCationNosbaFileHC.AutoSize = true;
            this.lblCationNosbaFileHC.Location = new Point(3, 7);
            this.lblCationNosbaFileHC.Name = "lblCationNosbaFileHC";
            this.lblCationNosbaFileHC.Size = new Size(100, 13);
            this.lblCationNosbaFileHC.TabIndex = 25;
            this.lblCationNosbaFileHC.Text = "PelsaRio File Script";
            // 
            // btnCloseCommHC
            // 
            this.btnCloseCommHC.BackColor = Color.Coral;
            this.btnCloseCommHC.Location = new Point(932, 23);
            this.btnCloseCommHC.Name = "btnCloseCommHC";
            this.btnCloseCommHC.Size = new Size(117, 22);
            this.btnCloseCommHC.TabIndex = 18;
            this.btnCloseCommHC.Text = "Close Communication";
            this.btnCloseCommHC.UseVisualStyleBackColor = false;
            this.btnCloseCommHC.Click += new EventHandler(this.btnCloseCommunication_Click);
            // 
            // cmbPortHC
            // 
            this.cmbPortHC.FormattingEnabled = true;
            this.cmbPortHC.Location = new Point(337, 23);
            this.cmbPortHC.Name = "cmbPortHC";
            this.cmbPortHC.Size = new Size(114, 21);
            this.cmbPortHC.TabIndex = 2;
            // 
            // btnOpenCommHC
            // 
            this.btnOpenCommHC.BackColor = Color.Coral;
            this.btnOpenCommHC.Location = new Point(458, 23);
            this.btnOpenCommHC.Name = "btnOpenCommHC";
            this.btnOpenCommHC.Size = new Size(117, 22);
            this.btnOpenCommHC.TabIndex = 3;
            this.btnOpenCommHC.Text = "Open Communication";
            this.btnOpenCommHC.UseVisualStyleBackColor = false;
            this.btnOpenCommHC.Click += new EventHandler(this.btnOpenCommHC_Click);
            // 
            // btnSearchFileHC
            // 
            this.btnSearchFileHC.BackColor = Color.Coral;
            this.btnSearchFileHC.Location = new Point(303, 22);
            this.btnSearchFileHC.Name = "btnSearchFileHC";
            this.btnSearchFileHC.Size = new Size(28, 23);
            this.btnSearchFileHC.TabIndex = 1;
            this.btnSearchFileHC.Text = "...";
            this.btnSearchFileHC.UseVisualStyleBackColor = false;
            this.btnSearchFileHC.Click += new EventHandler(this.btnSearchFile_Click);
            // 
            // txtXmlFileNameHC
            // 
            this.txtXmlFileNameHC.Location = new Point(3, 23);
            this.txtXmlFileNameHC.Name = "txtXmlFileNameHC";
            this.txtXmlFileNameHC.ReadOnly = true;
            this.txtXmlFileNameHC.Size = new Size(298, 20);
            this.txtXmlFileNameHC.TabIndex = 20;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.btnDevValid);
            this.groupBox1.Controls.Add(this.lblActualStep);
            this.groupBox1.Controls.Add(this.btnDevIdent);
            this.groupBox1.Controls.Add(this.lblStep);
            this.groupBox1.Controls.Add(this.progrBarFW);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.btnFwUpgrade);
            this.groupBox1.Controls.Add(this.txtBrowseFW);
            this.groupBox1.Controls.Add(this.btnBrowseFW);
            this.groupBox1.ForeColor = Color.White;
            this.groupBox1.Location = new Point(545, 319);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new Size(521, 101);
            this.groupBox1.TabIndex = 47;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Firmware Upgrade";
            // 
            // btnDevValid
            // 
            this.btnDevValid.BackColor = Color.Coral;
            this.btnDevValid.Location = new Point(131, 64);
            this.btnDevValid.Name = "btnDevValid";
            this.btnDevValid.Size = new Size(115, 23);
            this.btnDevValid.TabIndex = 49;
            this.btnDevValid.Text = "Device Validation";
            this.btnDevValid.UseVisualStyleBackColor = false;
            this.btnDevValid.Click += new EventHandler(this.btnDevValid_Click);
            // 
            // lblActualStep
            // 
            this.lblActualStep.AutoSize = true;
            this.lblActualStep.Location = new Point(439, 13);
            this.lblActualStep.Name = "lblActualStep";
            this.lblActualStep.Size = new Size(30, 13);
            this.lblActualStep.TabIndex = 50;
            this.lblActualStep.Text = "0 / 0";
            // 
            // btnDevIdent
            // 
            this.btnDevIdent.BackColor = Color.Coral;
            this.btnDevIdent.Location = new Point(10, 64);
            this.btnDevIdent.Name = "btnDevIdent";
            this.btnDevIdent.Size = new Size(115, 23);
            this.btnDevIdent.TabIndex = 48;
            this.btnDevIdent.Text = "Device Identification";
            this.btnDevIdent.UseVisualStyleBackColor = false;
            this.btnDevIdent.Click += new EventHandler(this.btnDevIdent_Click);
            // 
            // lblStep
            // 
            this.lblStep.AutoSize = true;
            this.lblStep.Location = new Point(402, 13);
            this.lblStep.Name = "lblStep";
            this.lblStep.Size = new Size(35, 13);
            this.lblStep.TabIndex = 49;
            this.lblStep.Text = "Step: ";
            // 
            // progrBarFW
            // 
            this.progrBarFW.Location = new Point(405, 29);
            this.progrBarFW.Name = "progrBarFW";
            this.progrBarFW.Size = new Size(100, 23);
            this.progrBarFW.TabIndex = 48;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new Point(6, 16);
            this.label1.Name = "label1";
            this.label1.Size = new Size(149, 13);
            this.label1.TabIndex = 46;
            this.label1.Text = "Browse for configuration file ...";
            // 
            // btnFwUpgrade
            // 
            this.btnFwUpgrade.BackColor = Color.Coral;
            this.btnFwUpgrade.Location = new Point(300, 29);
            this.btnFwUpgrade.Name = "btnFwUpgrade";
            this.btnFwUpgrade.Size = new Size(87, 23);
            this.btnFwUpgrade.TabIndex = 45;
            this.btnFwUpgrade.Text = "Upgrade";
            this.btnFwUpgrade.UseVisualStyleBackColor = false;
            this.btnFwUpgrade.Click += new EventHandler(this.btnFwUpgrade_Click);
            // 
            // txtBrowseFW
            // 
            this.txtBrowseFW.Location = new Point(9, 32);
            this.txtBrowseFW.Name = "txtBrowseFW";
            this.txtBrowseFW.ReadOnly = true;
            this.txtBrowseFW.Size = new Size(239, 20);
            this.txtBrowseFW.TabIndex = 43;
            // 
            // btnBrowseFW
            // 
            this.btnBrowseFW.BackColor = Color.Coral;
            this.btnBrowseFW.Location = new Point(254, 30);
            this.btnBrowseFW.Name = "btnBrowseFW";
            this.btnBrowseFW.Size = new Size(28, 23);
            this.btnBrowseFW.TabIndex = 44;
            this.btnBrowseFW.Text = "...";
            this.btnBrowseFW.UseVisualStyleBackColor = false;
            this.btnBrowseFW.Click += new EventHandler(this.btnBrowseFW_Click);
            // 
            // tabpgDeviceSimulator
            // 
            this.tabpgDeviceSimulator.BackColor = Color.Gray;
            this.tabpgDeviceSimulator.Controls.Add(this.pnlSimulatorH);
            this.tabpgDeviceSimulator.Location = new Point(4, 22);
            this.tabpgDeviceSimulator.Name = "tabpgDeviceSimulator";
            this.tabpgDeviceSimulator.Padding = new Padding(3);
            this.tabpgDeviceSimulator.Size = new Size(1076, 429);
            this.tabpgDeviceSimulator.TabIndex = 3;
            this.tabpgDeviceSimulator.Text = "SIMULATOR";
            this.tabpgDeviceSimulator.UseVisualStyleBackColor = true;
            // 
            // pnlSimulatorH
            // 
            this.pnlSimulatorH.AutoScroll = true;
            this.pnlSimulatorH.BackColor = Color.Gray;
            this.pnlSimulatorH.Controls.Add(this.txtRetryHS);
            this.pnlSimulatorH.Controls.Add(this.lblSendMaxByteHS);
            this.pnlSimulatorH.Controls.Add(this.txtSendMaxByteHS);
            this.pnlSimulatorH.Controls.Add(this.chkRetryCmdHS);
            this.pnlSimulatorH.Controls.Add(this.btnStartSessionHS);
            this.pnlSimulatorH.Controls.Add(this.chkCloseCommSectionHS);
            this.pnlSimulatorH.Controls.Add(this.chkAutomaticAckHS);
            this.pnlSimulatorH.Controls.Add(this.grbGeneralCommandHs);
            this.pnlSimulatorH.Controls.Add(this.lblSelectedCommandHS);
            this.pnlSimulatorH.Controls.Add(this.btnSendMessageHS);
            this.pnlSimulatorH.Controls.Add(this.propGridCommandHS);
            this.pnlSimulatorH.Controls.Add(this.lstboxCommandsHS);
            this.pnlSimulatorH.Controls.Add(this.label14);
            this.pnlSimulatorH.Controls.Add(this.btnCloseCommHS);
            this.pnlSimulatorH.Controls.Add(this.lblCationNosbaFileHS);
            this.pnlSimulatorH.Controls.Add(this.btnSearchFileHS);
            this.pnlSimulatorH.Controls.Add(this.txtXmlFileNameHS);
            this.pnlSimulatorH.Controls.Add(this.label13);
            this.pnlSimulatorH.Controls.Add(this.cmbPortHS);
            this.pnlSimulatorH.Controls.Add(this.btnOpenCommHS);
            this.pnlSimulatorH.Dock = DockStyle.Fill;
            this.pnlSimulatorH.ForeColor = Color.White;
            this.pnlSimulatorH.Location = new Point(3, 3);
            this.pnlSimulatorH.Name = "pnlSimulatorH";
            this.pnlSimulatorH.Size = new Size(1070, 423);
            this.pnlSimulatorH.TabIndex = 0;
            // 
            // txtRetryHS
            // 
            this.txtRetryHS.Location = new Point(706, 57);
            this.txtRetryHS.Name = "txtRetryHS";
            this.txtRetryHS.Size = new Size(41, 20);
            this.txtRetryHS.TabIndex = 10;
            this.txtRetryHS.Text = "0";
            this.txtRetryHS.KeyPress += new KeyPressEventHandler(this.txtRetryHS_KeyPress);
            this.txtRetryHS.Validating += new CancelEventHandler(this.txtRetry_Validating);
            // 
            // lblSendMaxByteHS
            // 
            this.lblSendMaxByteHS.AutoSize = true;
            this.lblSendMaxByteHS.Location = new Point(755, 57);
            this.lblSendMaxByteHS.Name = "lblSendMaxByteHS";
            this.lblSendMaxByteHS.Size = new Size(88, 13);
            this.lblSendMaxByteHS.TabIndex = 40;
            this.lblSendMaxByteHS.Text = "Max byte to send";
            // 
            // txtSendMaxByteHS
            // 
            this.txtSendMaxByteHS.Location = new Point(845, 57);
            this.txtSendMaxByteHS.Name = "txtSendMaxByteHS";
            this.txtSendMaxByteHS.Size = new Size(81, 20);
            this.txtSendMaxByteHS.TabIndex = 16;
            this.txtSendMaxByteHS.KeyPress += new KeyPressEventHandler(this.txtSendMaxByte_KeyPress);
            // 
            // chkRetryCmdHS
            // 
            this.chkRetryCmdHS.AutoSize = true;
            this.chkRetryCmdHS.BackColor = Color.Transparent;
            this.chkRetryCmdHS.CheckAlign = ContentAlignment.MiddleRight;
            this.chkRetryCmdHS.FlatAppearance.BorderColor = Color.White;
            this.chkRetryCmdHS.FlatAppearance.BorderSize = 5;
            this.chkRetryCmdHS.Location = new Point(649, 57);
            this.chkRetryCmdHS.Name = "chkRetryCmdHS";
            this.chkRetryCmdHS.Size = new Size(51, 17);
            this.chkRetryCmdHS.TabIndex = 39;
            this.chkRetryCmdHS.Text = "Retry";
            this.chkRetryCmdHS.UseVisualStyleBackColor = false;
            this.chkRetryCmdHS.CheckedChanged += new EventHandler(this.chkRetryCmdHS_CheckedChanged);
            // 
            // btnStartSessionHS
            // 
            this.btnStartSessionHS.BackColor = Color.Coral;
            this.btnStartSessionHS.Location = new Point(577, 23);
            this.btnStartSessionHS.Name = "btnStartSessionHS";
            this.btnStartSessionHS.Size = new Size(117, 22);
            this.btnStartSessionHS.TabIndex = 4;
            this.btnStartSessionHS.Text = "Start Session";
            this.btnStartSessionHS.UseVisualStyleBackColor = false;
            this.btnStartSessionHS.Click += new EventHandler(this.btnStartSessionHS_Click);
            // 
            // chkCloseCommSectionHS
            // 
            this.chkCloseCommSectionHS.AutoSize = true;
            this.chkCloseCommSectionHS.CheckAlign = ContentAlignment.MiddleRight;
            this.chkCloseCommSectionHS.Location = new Point(700, 25);
            this.chkCloseCommSectionHS.Name = "chkCloseCommSectionHS";
            this.chkCloseCommSectionHS.Size = new Size(221, 17);
            this.chkCloseCommSectionHS.TabIndex = 5;
            this.chkCloseCommSectionHS.Text = "Close communication after create session";
            this.chkCloseCommSectionHS.TextAlign = ContentAlignment.TopLeft;
            this.chkCloseCommSectionHS.UseVisualStyleBackColor = true;
            // 
            // chkAutomaticAckHS
            // 
            this.chkAutomaticAckHS.AutoSize = true;
            this.chkAutomaticAckHS.BackColor = Color.Transparent;
            this.chkAutomaticAckHS.CheckAlign = ContentAlignment.MiddleRight;
            this.chkAutomaticAckHS.FlatAppearance.BorderColor = Color.White;
            this.chkAutomaticAckHS.FlatAppearance.BorderSize = 5;
            this.chkAutomaticAckHS.Location = new Point(546, 57);
            this.chkAutomaticAckHS.Name = "chkAutomaticAckHS";
            this.chkAutomaticAckHS.Size = new Size(95, 17);
            this.chkAutomaticAckHS.TabIndex = 9;
            this.chkAutomaticAckHS.Text = "Automatic Ack";
            this.chkAutomaticAckHS.UseVisualStyleBackColor = false;
            // 
            // grbGeneralCommandHs
            // 
            this.grbGeneralCommandHs.Controls.Add(this.btnSendGeneraMsgHs);
            this.grbGeneralCommandHs.Controls.Add(this.lblInfoHs);
            this.grbGeneralCommandHs.Controls.Add(this.lblPDHs);
            this.grbGeneralCommandHs.Controls.Add(this.lblFCHs);
            this.grbGeneralCommandHs.Controls.Add(this.lblFTHs);
            this.grbGeneralCommandHs.Controls.Add(this.txtInfoHs);
            this.grbGeneralCommandHs.Controls.Add(this.txtPDHs);
            this.grbGeneralCommandHs.Controls.Add(this.txtFCHs);
            this.grbGeneralCommandHs.Controls.Add(this.txtFTHs);
            this.grbGeneralCommandHs.ForeColor = Color.White;
            this.grbGeneralCommandHs.Location = new Point(546, 83);
            this.grbGeneralCommandHs.Name = "grbGeneralCommandHs";
            this.grbGeneralCommandHs.Size = new Size(240, 201);
            this.grbGeneralCommandHs.TabIndex = 11;
            this.grbGeneralCommandHs.TabStop = false;
            this.grbGeneralCommandHs.Text = "General Command";
            // 
            // btnSendGeneraMsgHs
            // 
            this.btnSendGeneraMsgHs.BackColor = Color.Coral;
            this.btnSendGeneraMsgHs.Location = new Point(124, 173);
            this.btnSendGeneraMsgHs.Name = "btnSendGeneraMsgHs";
            this.btnSendGeneraMsgHs.Size = new Size(110, 22);
            this.btnSendGeneraMsgHs.TabIndex = 16;
            this.btnSendGeneraMsgHs.Text = "Send Message";
            this.btnSendGeneraMsgHs.UseVisualStyleBackColor = false;
            this.btnSendGeneraMsgHs.Click += new EventHandler(this.btnSendGeneralCmdHs_Click);
            // 
            // lblInfoHs
            // 
            this.lblInfoHs.AutoSize = true;
            this.lblInfoHs.Location = new Point(6, 98);
            this.lblInfoHs.Name = "lblInfoHs";
            this.lblInfoHs.Size = new Size(32, 13);
            this.lblInfoHs.TabIndex = 39;
            this.lblInfoHs.Text = "INFO";
            // 
            // lblPDHs
            // 
            this.lblPDHs.AutoSize = true;
            this.lblPDHs.Location = new Point(8, 72);
            this.lblPDHs.Name = "lblPDHs";
            this.lblPDHs.Size = new Size(22, 13);
            this.lblPDHs.TabIndex = 38;
            this.lblPDHs.Text = "PD";
            // 
            // lblFCHs
            // 
            this.lblFCHs.AutoSize = true;
            this.lblFCHs.Location = new Point(8, 47);
            this.lblFCHs.Name = "lblFCHs";
            this.lblFCHs.Size = new Size(20, 13);
            this.lblFCHs.TabIndex = 37;
            this.lblFCHs.Text = "FC";
            // 
            // lblFTHs
            // 
            this.lblFTHs.AutoSize = true;
            this.lblFTHs.Location = new Point(8, 19);
            this.lblFTHs.Name = "lblFTHs";
            this.lblFTHs.Size = new Size(20, 13);
            this.lblFTHs.TabIndex = 36;
            this.lblFTHs.Text = "FT";
            // 
            // txtInfoHs
            // 
            this.txtInfoHs.Location = new Point(44, 95);
            this.txtInfoHs.Multiline = true;
            this.txtInfoHs.Name = "txtInfoHs";
            this.txtInfoHs.ScrollBars = ScrollBars.Both;
            this.txtInfoHs.Size = new Size(190, 72);
            this.txtInfoHs.TabIndex = 15;
            this.txtInfoHs.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // txtPDHs
            // 
            this.txtPDHs.Location = new Point(44, 68);
            this.txtPDHs.MaxLength = 14;
            this.txtPDHs.Name = "txtPDHs";
            this.txtPDHs.Size = new Size(113, 20);
            this.txtPDHs.TabIndex = 14;
            this.txtPDHs.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // txtFCHs
            // 
            this.txtFCHs.Location = new Point(44, 44);
            this.txtFCHs.MaxLength = 4;
            this.txtFCHs.Name = "txtFCHs";
            this.txtFCHs.Size = new Size(113, 20);
            this.txtFCHs.TabIndex = 13;
            this.txtFCHs.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // txtFTHs
            // 
            this.txtFTHs.Location = new Point(44, 18);
            this.txtFTHs.MaxLength = 2;
            this.txtFTHs.Name = "txtFTHs";
            this.txtFTHs.Size = new Size(113, 20);
            this.txtFTHs.TabIndex = 12;
            this.txtFTHs.Validating += new CancelEventHandler(this.txtCmdGeneral_Validating);
            // 
            // lblSelectedCommandHS
            // 
            this.lblSelectedCommandHS.AutoSize = true;
            this.lblSelectedCommandHS.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblSelectedCommandHS.ForeColor = Color.Gainsboro;
            this.lblSelectedCommandHS.Location = new Point(264, 50);
            this.lblSelectedCommandHS.Name = "lblSelectedCommandHS";
            this.lblSelectedCommandHS.Size = new Size(61, 13);
            this.lblSelectedCommandHS.TabIndex = 38;
            this.lblSelectedCommandHS.Text = "Command";
            // 
            // btnSendMessageHS
            // 
            this.btnSendMessageHS.BackColor = Color.Coral;
            this.btnSendMessageHS.Location = new Point(932, 57);
            this.btnSendMessageHS.Name = "btnSendMessageHS";
            this.btnSendMessageHS.Size = new Size(117, 22);
            this.btnSendMessageHS.TabIndex = 8;
            this.btnSendMessageHS.Text = "Send Command";
            this.btnSendMessageHS.UseVisualStyleBackColor = false;
            this.btnSendMessageHS.Click += new EventHandler(this.btnSendMessage_Click);
            // 
            // propGridCommandHS
            // 
            this.propGridCommandHS.HelpVisible = false;
            this.propGridCommandHS.Location = new Point(264, 74);
            this.propGridCommandHS.Name = "propGridCommandHS";
            this.propGridCommandHS.PropertySort = PropertySort.NoSort;
            this.propGridCommandHS.Size = new Size(275, 264);
            this.propGridCommandHS.TabIndex = 7;
            this.propGridCommandHS.ToolbarVisible = false;
            this.propGridCommandHS.PropertyValueChanged += new PropertyValueChangedEventHandler(this.propGridCommandHS_PropertyValueChanged);
            // 
            // lstboxCommandsHS
            // 
            this.lstboxCommandsHS.FormattingEnabled = true;
            this.lstboxCommandsHS.Location = new Point(3, 74);
            this.lstboxCommandsHS.Name = "lstboxCommandsHS";
            this.lstboxCommandsHS.Size = new Size(255, 264);
            this.lstboxCommandsHS.TabIndex = 6;
            this.lstboxCommandsHS.SelectedValueChanged += new EventHandler(this.lstboxCommandsHS_SelectedValueChanged);
            // 
            // label14
            // 
            this.label14.AutoSize = true;
            this.label14.Location = new Point(3, 50);
            this.label14.Name = "label14";
            this.label14.Size = new Size(59, 13);
            this.label14.TabIndex = 36;
            this.label14.Text = "Commands";
            // 
            // btnCloseCommHS
            // 
            this.btnCloseCommHS.BackColor = Color.Coral;
            this.btnCloseCommHS.Location = new Point(932, 23);
            this.btnCloseCommHS.Name = "btnCloseCommHS";
            this.btnCloseCommHS.Size = new Size(117, 22);
            this.btnCloseCommHS.TabIndex = 17;
            this.btnCloseCommHS.Text = "Close Communication";
            this.btnCloseCommHS.UseVisualStyleBackColor = false;
            this.btnCloseCommHS.Click += new EventHandler(this.btnCloseCommunication_Click);
            // 
            // lblCationNosbaFileHS
            // 
            this.lblCationNosbaFileHS.AutoSize = true;
            this.lblCationNosbaFileHS.Location = new Point(3, 7);
            this.lblCationNosbaFileHS.Name = "lblCationNosbaFileHS";
            this.lblCationNosbaFileHS.Size = new Size(100, 13);
            this.lblCationNosbaFileHS.TabIndex = 24;
            this.lblCationNosbaFileHS.Text = "PelsaRio File Script";
            // 
            // btnSearchFileHS
            // 
            this.btnSearchFileHS.BackColor = Color.Coral;
            this.btnSearchFileHS.Location = new Point(303, 22);
            this.btnSearchFileHS.Name = "btnSearchFileHS";
            this.btnSearchFileHS.Size = new Size(28, 23);
            this.btnSearchFileHS.TabIndex = 1;
            this.btnSearchFileHS.Text = "...";
            this.btnSearchFileHS.UseVisualStyleBackColor = false;
            this.btnSearchFileHS.Click += new EventHandler(this.btnSearchFile_Click);
            // 
            // txtXmlFileNameHS
            // 
            this.txtXmlFileNameHS.Location = new Point(3, 23);
            this.txtXmlFileNameHS.Name = "txtXmlFileNameHS";
            this.txtXmlFileNameHS.ReadOnly = true;
            this.txtXmlFileNameHS.Size = new Size(298, 20);
            this.txtXmlFileNameHS.TabIndex = 23;
            // 
            // label13
            // 
            this.label13.AutoSize = true;
            this.label13.Location = new Point(337, 7);
            this.label13.Name = "label13";
            this.label13.Size = new Size(26, 13);
            this.label13.TabIndex = 22;
            this.label13.Text = "Port";
            // 
            // cmbPortHS
            // 
            this.cmbPortHS.FormattingEnabled = true;
            this.cmbPortHS.Location = new Point(337, 23);
            this.cmbPortHS.Name = "cmbPortHS";
            this.cmbPortHS.Size = new Size(114, 21);
            this.cmbPortHS.TabIndex = 2;
            // 
            // btnOpenCommHS
            // 
            this.btnOpenCommHS.BackColor = Color.Coral;
            this.btnOpenCommHS.Location = new Point(458, 23);
            this.btnOpenCommHS.Name = "btnOpenCommHS";
            this.btnOpenCommHS.Size = new Size(117, 22);
            this.btnOpenCommHS.TabIndex = 3;
            this.btnOpenCommHS.Text = "Open Communication";
            this.btnOpenCommHS.UseVisualStyleBackColor = false;
            this.btnOpenCommHS.Click += new EventHandler(this.btnOpenCommHS_Click);
            // 
            // SessionCmdNumLbl
            // 
            this.SessionCmdNumLbl.AutoSize = true;
            this.SessionCmdNumLbl.Location = new Point(5, 353);
            this.SessionCmdNumLbl.Name = "SessionCmdNumLbl";
            this.SessionCmdNumLbl.Size = new Size(148, 13);
            this.SessionCmdNumLbl.TabIndex = 51;
            this.SessionCmdNumLbl.Text = "Session actual command: 0/0";
            // 
            // HarnessForm
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new Size(1084, 738);
            this.Controls.Add(this.splitCntrMain);
            this.Controls.Add(this.pnlLogo);
            this.Name = "HarnessForm";
            this.Text = "Harness/Simulator";
            this.Load += new EventHandler(this.HarnessForm_Load);
            this.FormClosing += new FormClosingEventHandler(this.HarnessForm_FormClosing);
            this.pnlLogo.ResumeLayout(false);
            this.pnlLogo.PerformLayout();
            this.grbWorkAs.ResumeLayout(false);
            this.grbWorkAs.PerformLayout();
            this.grbPort.ResumeLayout(false);
            this.grbPort.PerformLayout();
            this.splitCntrMain.Panel1.ResumeLayout(false);
            this.splitCntrMain.Panel2.ResumeLayout(false);
            this.splitCntrMain.ResumeLayout(false);
            this.splitCntrInfoComunication.Panel1.ResumeLayout(false);
            this.splitCntrInfoComunication.Panel2.ResumeLayout(false);
            this.splitCntrInfoComunication.ResumeLayout(false);
            this.splitCntrInfoChild.Panel1.ResumeLayout(false);
            this.splitCntrInfoChild.Panel2.ResumeLayout(false);
            this.splitCntrInfoChild.ResumeLayout(false);
            this.tabCntrHS.ResumeLayout(false);
            this.tabpgHarnessClient.ResumeLayout(false);
            this.pnlCH.ResumeLayout(false);
            this.pnlCH.PerformLayout();
            this.grbGeneralCommandHc.ResumeLayout(false);
            this.grbGeneralCommandHc.PerformLayout();
            ((ISupportInitialize)(this.pboxIcon)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.tabpgDeviceSimulator.ResumeLayout(false);
            this.pnlSimulatorH.ResumeLayout(false);
            this.pnlSimulatorH.PerformLayout();
            this.grbGeneralCommandHs.ResumeLayout(false);
            this.grbGeneralCommandHs.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
