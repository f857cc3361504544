/*
 * Wraps a BTGUI editor control as an SDC component that the host can initialise, draw, navigate,
 * validate and relocalise. BTGUIConfiguration reads three file names from a config node, and
 * BTGUIFactory passes them into BTGUIManager with the host's brand, base path and resources.
 * InitBTGUI later joins each name with the base path to build the control. The manager keeps the
 * project XML given to SetProjectXml and replays it to the control on Draw, forwards navigation
 * and clipboard commands, and re-raises the control's events as its own. Init has to run before
 * any member that touches the control, because the control is only created there.
 * SetLocalizationString has to come before Init for its list to reach the control's Init call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTGUI;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Utility;
using System.IO;
using CalraVia.Core;

namespace CalraVia.SDC.Manager
{
    class BTGUIFactory
    {
        /// <summary>
        /// conf must be a BTGUIConfiguration: any other type becomes null at the as cast, and the
        /// field reads below then throw a NullReferenceException.
        /// </summary>
        internal SDCComponent GetSDCComponent(String brandCode, String applicationName, String basePath, TxtResourceManager rm, SDCComponentConfiguration conf, String langCode, bool textId, int logLevel)
        {
            BTGUIConfiguration btGuiConfiguration = (conf as BTGUIConfiguration);

            return new BTGUIManager(brandCode, applicationName, basePath, btGuiConfiguration.BtGuiConfXml, btGuiConfiguration.Gui, btGuiConfiguration.Navigation, rm, langCode, textId, logLevel);
        }
    }

    class BTGUIConfiguration : SDCComponentConfiguration
    {
        internal String BtGuiConfXml;
        internal String Gui;
        internal String Navigation;

        /// <summary>
        /// The btguiconfig, gui and navigation attributes must all be present; a missing one makes
        /// the indexer return null and the Value read throws.
        /// </summary>
        internal BTGUIConfiguration(XmlNode node)
        {
            this.BtGuiConfXml = node.Attributes["btguiconfig"].Value;
            this.Gui = node.Attributes["gui"].Value;
            this.Navigation = node.Attributes["navigation"].Value;
        }
    }

    internal class BTGUIManager : SDCComponent, IManageProject, ILanguageChangeable, ILocalizable
    {
        /// <summary>
        /// Passed to the control's Init unformatted, with its placeholder left in place.
        /// </summary>
        private const String SkinName = "skin.{0}.zip";
        
        // Stringhe caricate dalla root del CFG (Brand/xxx/file.cfg)
        private List<String> _localizationStrings;

        public event NewCfgFileGeneratedHandler NewCfgFileGenerated;
        public event DrawingInProgressEventHandler DrawStarted;
        public event DrawingInProgressEventHandler DrawEnded;
        public event ProjectValidationCompletedHandler ProjectValidationCompleted;
        public event BTGUIButtonsStatusChangedHandler ButtonsStatusChanged;

        private String _bTGUIConfigFilename;
        private String _guiFilename;
        private String _bTGUINavigationFilename;
        private CalraVia.BTGUI.BTGUI _btgui;
        private String _brandCode;
        private String _applicationName;
        private String _basePath;
        private TxtResourceManager _rm;
        private string _langCode;
        private bool _textId;

        private int _logLevel;

        /// <summary>
        /// Filled by the ProjectValidationCompleted handler and handed out by GetCustomErrors; it
        /// is null until the control first raises that event.
        /// </summary>
        private ProjectValidity _projectValidity;

        /// <summary>
        /// Holds the last document given to SetProjectXml; Draw reloads the control from it, so a
        /// Draw before any SetProjectXml passes null.
        /// </summary>
        private XmlDocument _currentProjectXml;
        
        private ThreadingHelper _threadHelper;

        internal BTGUIManager(String brandCode, String applicationName, String basePath,
            String bTGUIConfigFilename, String guiFilename, String bTGUINavigationFilename, TxtResourceManager rm, string langCode, bool textId, int logLevel)
            : base()
        {
            LogManager.Log("[BTGUIManager]");
            _brandCode = brandCode;
            _applicationName = applicationName;
            _basePath = basePath;
            _rm = rm;
            _bTGUIConfigFilename = bTGUIConfigFilename;
            _guiFilename = guiFilename;
            _bTGUINavigationFilename = bTGUINavigationFilename;
            _langCode = langCode;
            _textId = textId;
            _logLevel = logLevel;

            // Each manager owns its own ThreadingHelper, which logs through the shared LogManager
            // logger; InitBTGUI resets it on every re-initialisation.
            _threadHelper = new ThreadingHelper();
            _threadHelper.MyLogger = LogManager.MyLogger;
        }

        /// <summary>
        /// Null before Init and after Dispose, because the control only exists between InitBTGUI
        /// and UninitBTGUI.
        /// </summary>
        public override UserControl TheControl
        {
            get {
                return this._btgui;
            }
        }

        #region IManageProject Members

        public override void Init()
        {
            // Each call builds a fresh control, so after a repeated Init the host must read
            // TheControl again.
            InitBTGUI();
        }

        public override void Draw()
        {
            LogManager.Log("[BTGUIManager][Draw]");
            // DrawStarted is raised before the reload and DrawEnded in the finally block, so
            // listeners always see a matching end even when InitProject throws.
            try
            {
                btgui_DrawStarted();
                _btgui.InitProject(_currentProjectXml, true);
            }            
            finally
            {
                btgui_DrawEnded();
            }
        }

        #endregion

        #region init/uninit

        /// <summary>
        /// Tears down any previous control before creating the new one, so calling Init twice
        /// leaves only one live control with one set of handlers.
        /// </summary>
        private void InitBTGUI()
        {
            _threadHelper.Reset();
            LogManager.Log("[BTGUIManager][InitBTGUI]");

            // Libero le risorse del vecchio GUI
            UninitBTGUI();

            // Creo il nuovo controllo
            _btgui = new CalraVia.BTGUI.BTGUI();
            this._btgui.AutoSize = true;
            this._btgui.BackColor = System.Drawing.SystemColors.Control;
            this._btgui.Dock = System.Windows.Forms.DockStyle.Fill;
            this._btgui.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this._btgui.Location = new System.Drawing.Point(3, 3);
            this._btgui.Name = "btgui1";
            this._btgui.Size = new System.Drawing.Size(990, 539);
            this._btgui.TabIndex = 1;

            AppFolderManager.GetFolder(FolderTypes.CurrentProject);
            // Handlers are attached before the control's Init, so events it raises while
            // initialising already reach this manager.
            AssignEventHandlers();
            // Debug mode is read from the global setting on every init. The Init call below joins
            // each configured file name with _basePath and passes _localizationStrings as the
            // field holds it now, which is null if SetLocalizationString never ran.
            _btgui.DebugMode = GlobalProperties.GetDebugMode();
            //init the BTGUI, which will init the UI, that will load the uie file
            _btgui.Init(SDCUtility.TP, _rm, Path.Combine(_basePath, _bTGUIConfigFilename), null,
                Path.Combine(_basePath, _guiFilename),
                Path.Combine(_basePath, _bTGUINavigationFilename),
                AppFolderManager.GetFolder(FolderTypes.ApplicationDataEvs),
                AppFolderManager.GetFolder(FolderTypes.CommonDataEvs),
                AppFolderManager.GetFolder(FolderTypes.SharedDoc),
                _langCode, -1, true, SkinName,
                _logLevel,
                AppFolderManager.GetFolder(FolderTypes.StaticData),
                null, this._localizationStrings);
        }

        /// <summary>
        /// Handlers are removed before UnInit and Dispose, so the discarded control no longer calls
        /// back into this manager. Nulling the field makes a second call do nothing.
        /// </summary>
        private void UninitBTGUI()
        {
            LogManager.Log("[BTGUIManager][UninitBTGUI]");
            if (_btgui != null)
            {
                UnassignEventHandlers();
                _btgui.UnInit();
                _btgui.Dispose();
                _btgui = null;
            }
        }

        /// <summary>
        /// Calls after the first do nothing, because UninitBTGUI checks for a null control.
        /// </summary>
        public override void Dispose()
        {
            LogManager.Log("[BTGUIManager][Dispose]");
            UninitBTGUI();
        }

        #endregion

        #region event handling

        private void AssignEventHandlers()
        {
            // Every handler attached here has a matching removal in UnassignEventHandlers; a
            // handler added here but not removed there leaves a discarded control holding a
            // reference to this manager after re-init.
            this._btgui.ProjectModified += new CalraVia.BTGUI.ProjectModifiedEventHandler(btgui_ProjectModified);
            this._btgui.DrawStarted += new DrawingInProgressEventHandler(btgui_DrawStarted);
            this._btgui.DrawEnded += new DrawingInProgressEventHandler(btgui_DrawEnded);
            this._btgui.ProjectValidationCompleted += new ProjectValidationCompletedHandler(btgui_ProjectValidationCompleted);
            _btgui.NewCfgFileGenerated += new NewCfgFileGeneratedHandler(btgui_NewCfgFileGenerated);
            this._btgui.BTGUIButtonsStatusChanged += new BTGUIButtonsStatusChangedHandler(btgui_BTGUIButtonsStatusChanged);
        }

        private void btgui_BTGUIButtonsStatusChanged(Object sender,
            bool? backEnabled, bool? aheadEnabled, bool? upEnabled, bool? downEnabled,
            bool? copyEnabled, bool? cutEnabled, bool? pasteEnabled)
        {
            LogManager.Log("[BTGUIManager][btgui_BTGUIButtonsStatusChanged]");
            // The seven nullable flags pass through unchanged, nulls included, with the control as
            // sender rather than this manager.
            if (ButtonsStatusChanged != null)
                ButtonsStatusChanged(sender, backEnabled, aheadEnabled, upEnabled, downEnabled,
                    copyEnabled, cutEnabled, pasteEnabled);
        }

        #region Navigation

        public void Next()
        {
            // These four navigation methods, like Copy, Cut and Paste, call the control directly
            // and need Init to have run first.
            this._btgui.Navigate(Destination.Ahead);
        }

        public void Prev()
        {
            this._btgui.Navigate(Destination.Back);
        }

        public void Up()
        {            
            this._btgui.Navigate(Destination.Up);
        }

        public void Down()
        {            
            this._btgui.Navigate(Destination.Down);
        }

        #endregion

        #region Copy/Move

        public void Copy()
        {
            _btgui.Copy();
        }

        public void Cut()
        {
            _btgui.Cut();
        }

        public void Paste()
        {
            _btgui.Paste();
        }

        #endregion

        private void UnassignEventHandlers()
        {
            if (_btgui != null)
            {
                // Removing with a new delegate instance works because delegates compare equal when
                // they wrap the same method on the same target.
                this._btgui.ProjectModified -= new CalraVia.BTGUI.ProjectModifiedEventHandler(btgui_ProjectModified);
                this._btgui.DrawStarted -= new DrawingInProgressEventHandler(btgui_DrawStarted);
                this._btgui.DrawEnded -= new DrawingInProgressEventHandler(btgui_DrawEnded);
                this._btgui.ProjectValidationCompleted -= new ProjectValidationCompletedHandler(btgui_ProjectValidationCompleted);
                _btgui.NewCfgFileGenerated -= new NewCfgFileGeneratedHandler(btgui_NewCfgFileGenerated);
                this._btgui.BTGUIButtonsStatusChanged -= new BTGUIButtonsStatusChangedHandler(btgui_BTGUIButtonsStatusChanged);
            }
        }
        
        void btgui_NewCfgFileGenerated(object sender, BTFileInfo file)
        {
            // Re-raised with the control as sender, not this manager.
            if (NewCfgFileGenerated != null)
            {
                NewCfgFileGenerated(sender, file);
            }
        }

        /// <summary>
        /// EventHandler del BTGUI per il validate del progetto
        /// Salvo la validazione in un local member
        /// </summary>
        /// <param name="sender">BTGUI sender</param>
        /// <param name="projectValidity">Validazione totale BTGUI</param>
        void btgui_ProjectValidationCompleted(object sender, ProjectValidity projectValidity)
        {
            LogManager.Log("[BTGUIManager][GetCustomErrors] btgui_ProjectValidationCompleted");
            // Overwrites any earlier result; GetCustomErrors returns whatever is stored here.
            this._projectValidity = projectValidity;
        }

        private void btgui_DrawEnded()
        {
            if (DrawEnded != null) DrawEnded();
        }
        private void btgui_DrawStarted()
        {
            if (DrawStarted != null) DrawStarted();
        }

        /// <summary>
        /// EventHandler del BTGUI per il ProjectModify
        /// Lancia l'eventHandler del SDC per la gestione propagazione modifiche fra gli Step
        /// </summary>
        /// <param name="sender">GUI sender</param>
        /// <param name="sourceType">Tipo operazione</param>
        /// <param name="args">Argomenti dell'operazione</param>
        /// <param name="mustCheckProjectValidity">Richiedo ricalcolo validazione per il mio step</param>
        private void btgui_ProjectModified(Object sender, ModificationSource sourceType, object args, bool mustCheckProjectValidity, XmlDocument doc)
        {
            // Only the sender, this component's Id and the document are passed on; the
            // modification source, its args and the validity flag are dropped.
            if (ProjectModified != null)
                ProjectModified(sender, this.Id, doc);
        }

        #endregion

        #region IManageProject Members
        /// <summary>
        /// Metodo utilizzato per il caricamento del progetto sul componente.
        /// Specifico l'azione richiesta per ottimizzare i refresh multipli da SDC -> BTGUI
        /// </summary>
        /// <param name="projectXml">Xml di progetto caricato dal comp</param>
        /// <param name="action">Azione specifica per il componente</param>
        public void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action)
        {
            LogManager.Log("[BTGUIManager][SetProjectXml]");

            // The document is stored for every action, so Draw later reloads it even when the
            // control was not updated here.
            this._currentProjectXml = projectXml;
            LogManager.Log("[BTGUIManager][SetProjectXml] action = {0}", action);
            // First, CopyCut and Paste all push the document into the control with the same true
            // flag; None and any other value only store it.
            switch (action)
            {
                case SetProjectXmlAction.None:
                    break;
                case SetProjectXmlAction.First:
                    _btgui.SetProjectXml(_currentProjectXml, true);
                    break;
                case SetProjectXmlAction.CopyCut:
                    _btgui.SetProjectXml(_currentProjectXml, true);
                    break;
                case SetProjectXmlAction.Paste:
                    _btgui.SetProjectXml(_currentProjectXml, true);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Always returns false with a null obj, so this component claims no validity items.
        /// </summary>
        public bool DoesManageValidityItem(ValidityItem vItem, out object obj)
        {
            obj = null;
            return false;
        }

        /// <summary>
        /// Starts the control's check, then returns the value last stored by
        /// btgui_ProjectValidationCompleted, stamped with this component's Id. The result is
        /// current only if the control raised that event before StartCheckProjectValidity returned.
        /// </summary>
        public ProjectValidity GetCustomErrors()
        {
            LogManager.Log("[BTGUIManager][GetCustomErrors]");
            LogManager.Log("[BTGUIManager][GetCustomErrors] StartCheckProjectValidity . . . ");
            _btgui.StartCheckProjectValidity(false);
            LogManager.Log("[BTGUIManager][GetCustomErrors] StartCheckProjectValidity OK");
            _projectValidity.OwnerId = this.Id;
            return _projectValidity;
        }

        public Hashtable GetLeafDescription()
        {
            // Returns a new empty table on every call.
            return (new Hashtable());
        }

        public event CalraVia.Core.SDCCore.Interfaces.ProjectModifiedEventHandler ProjectModified;

        public bool ExistsProject()
        {
            // Always true, whatever document is loaded.
            return true;
        }
        #endregion

        public void ChangeLanguage(String langCode, TxtResourceManager newMasterRes)
        {
            // Kept for a later Init, which makes the editor again in this language.
            _langCode = langCode;
            _rm = newMasterRes;
            // Requires Init to have run, because the control is called directly.
            _btgui.ChangeUILanguage(langCode, newMasterRes);
        }

        #region ILocalizable Members

        public List<String> GetLocalizationString()
        {
            // Returns the stored list reference itself, not a copy, and null until
            // SetLocalizationString runs.
            return _localizationStrings;
        }

        public void SetLocalizationString(List<String> locStrings)
        {
            _localizationStrings = locStrings;
        }
        #endregion
    }
}
