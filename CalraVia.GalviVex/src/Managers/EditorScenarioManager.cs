/*
 * Wraps one of two COM scenario editors, chosen by brand, for the parameter last passed to
 * SetParameter. Each show or CSV export builds a new editor from that parameter's scenario info
 * and the two MHZ paths, uses it, then releases it. ShowEditorScenario shows the editor modally
 * and raises EditorScenarioClosed with the parameter once the editor closes. MakeCSV asks for a
 * target file and reports the export result in a message box. Failures are logged through
 * LogExceptionRequired where the method does so, then raised again as BTException.
 */
namespace CalraVia.GalviVex.Managers
{
    using CalraVia.Core;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.SDCCore;
    using CalraVia.Core.Utils;
    using System;
    using System.Runtime.InteropServices;
    using CalraVia.GalviVex.Model;
    using Localization;
    using OEditor40;
    using ODesigner40;
    using CalraVia.GalviVex.Utility;
	using System.IO;

    /// <summary>
    /// Class EditorScenarioManager.
    /// </summary>
    internal class EditorScenarioManager
    {
        /// <summary>
        /// Value kept until Set61KoSysAddress parses a number, and restored by Reset61KoSysAddress;
        /// it reaches SysAddressGateway only when an MHZ file exists.
        /// </summary>
        const int default61KOSysAddress = -1;
        string _applicationName;
        string _brand;
        int _61KOSysAddress = default61KOSysAddress;

        #region Events

        /// <summary>
        /// Occurs when [editor scenario closed].
        /// </summary>
        internal event EditorScenarioClosedEventHandler EditorScenarioClosed;

        /// <summary>
        /// Occurs when [log exception required].
        /// </summary>
        internal event LogExceptionRequiredEventHandler LogExceptionRequired;

        /// <summary>
        /// Occurs when [log required].
        /// </summary>
        internal event LogRequiredEventHandler LogRequired;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the EditorScenarioManager class.
        /// </summary>
        /// <param name="tmpMhzPath"></param>
        /// <param name="mhzPath"></param>
        ///<param name="applicationName"></param>
        ///<param name="brand"></param>
        internal EditorScenarioManager(string tmpMhzPath, string mhzPath, string applicationName, string brand)
        {
			// The paths are only stored here; IsBabelFishBased checks whether the files exist on
			// every call, so a file created later is picked up by the next editor built.
			_isEditorScenarioRunning = false;
			_tmpMhzPath = tmpMhzPath;
			_mhzPath = mhzPath;
            _applicationName = applicationName;
            _brand = brand;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Sets the parameter.
        /// </summary>
        /// <param name="parameter">The parameter.</param>
        internal void SetParameter(Parameter parameter)
        {
            try
            {
                // A null parameter is ignored, so the previous parameter and any editor still held
                // stay as they are.
                if (parameter == null)
                {
                    return;
                }
                // Selecting the parameter with the same Id again is a no-op; only a different Id
                // replaces it and releases the editors built for the old one.
                if ((_parameter != null) && (_parameter.Id.Equals(parameter.Id)))
                {
                    return;
                }
                _parameter = parameter;
                Dispose();
            }
            catch(Exception ex)
            {
                LogException("[EditorScenarioManager][SetParameter]", ex);
                throw ex;
            }
        }

		private bool IsBabelFishBased()
		{
			// Either file existing is enough to turn on the MHZ settings in CreateEditorScenario.
			return File.Exists(_tmpMhzPath) || File.Exists(_mhzPath);
		}

		private string GetMHZPath()
		{
			// The temporary path wins: with both files present the result is _tmpMhzPath, with
			// only _mhzPath present it is _mhzPath, with neither it is null.
			if (!IsBabelFishBased()) { return null; }
			if (File.Exists(_tmpMhzPath)) { return _tmpMhzPath; }
			return _mhzPath;	
		}

        /// <summary>
        /// Shows the editor scenario.
        /// </summary>
        /// <exception cref="CalraVia.Core.Exceptions.BTException"> if an error occured.</exception>
        internal void ShowEditorScenario()
        {
            try
            {
                // A call made while an editor is already up returns at once instead of building a
                // second editor.
                if (_isEditorScenarioRunning) { return; }
                // Throws NullReferenceException if SetParameter was never called with a non-null
                // parameter; the catch turns it into a BTException.
                // A fresh COM editor is built for every show and released right after it closes,
                // so settings never carry over between sessions.
                CreateEditorScenario();
                _isEditorScenarioRunning = true;
                // Brands other than CalraVia and Calberix show nothing.
                if (BrandHelper.IsBrandCalraVia(_brand))
                {
                    bt_scenEd.Reset();
                    bt_scenEd.Show();
                    // Cleared before the closed event so a handler that calls ShowEditorScenario
                    // again is not turned away by the guard above.
                    _isEditorScenarioRunning = false;
            		if (EditorScenarioClosed != null) 
            		{ 
                        EditorScenarioClosed(_parameter);
            		}
                    DisposeBTScenEd();
                }
                else if (BrandHelper.IsBrandCalberix(_brand))
                {
                    lg_scenEd.Reset();
                    lg_scenEd.Show();
                    _isEditorScenarioRunning = false;
            		if (EditorScenarioClosed != null) 
            		{ 
                        EditorScenarioClosed(_parameter);
            		}
                    DisposeLGScenEd();
                }
                // Also reached for a brand that matches neither branch, where the flag set above
                // would otherwise stay true.
                _isEditorScenarioRunning = false;
            }
            catch(Exception ex)
            {
                _isEditorScenarioRunning = false;
                // An editor left by a reset or show that failed is released here.
                Dispose();
                // A BTException passes through unchanged; any other error is replaced by the
                // generic localized message, and this method does not log it.
                if (ex is BTException) { throw ex; }
                throw new BTException(Localize.GetString("err.UnableInitEditorScenario"));
            }	
        }
        private void CreateEditorScenario()
        {
            EditorScenarioInfo e = _parameter.EditorScenario;
            bool usaTextId = GalviVexUtility.TextId;
            string fileToLoad = e.FileToOpen;
            string parentExeTIWeb = "TIWEB";
            // The language code is converted to its ISO form and upper-cased before the editor
            // gets it.
            string currLang = SDCCommonUtils.ConvertLangIso(GalviVexUtility.LangCode).ToUpper();
            bool modal = true;
            // For example, application "App" and project "P1" give the title "App - P1".
            string title = string.Format("{0} - {1}", 
                                         _applicationName,
                                         e.ProjectName);

            if (BrandHelper.IsBrandCalraVia(_brand))
            {
                // An editor still held (the closed event may open the editor again before the
                // first is released) is released first.
                DisposeBTScenEd();
                bt_scenEd = new OEditor40.Edit();
                bt_scenEd.FileToOpen = fileToLoad;
                bt_scenEd.ParentEXEname = parentExeTIWeb;
                bt_scenEd.TEXTID = usaTextId;
                bt_scenEd.ParentLang = currLang;
                bt_scenEd.Modal = modal;
                bt_scenEd.ProjectName = title;
                bool enabledBabelFish = false;
                // Without an MHZ file the gateway properties are not set, and EnabledBabelfish is
                // false.
                if (IsBabelFishBased())
                {
                    bt_scenEd.GotoBusIN = 1;
                    bt_scenEd.MHZProjectFile = GetMHZPath();
                    bt_scenEd.KOGateway = 61;
                    bt_scenEd.SysAddressGateway = _61KOSysAddress;
                    enabledBabelFish = true;
                }
                bt_scenEd.EnabledBabelfish = enabledBabelFish;
            }
            else if (BrandHelper.IsBrandCalberix(_brand))
            {
                // Gets the same settings as the CalraVia branch; keep both branches in step when
                // one changes.
                DisposeLGScenEd();
                lg_scenEd = new ODesigner40.Edit();
                lg_scenEd.FileToOpen = fileToLoad;
                lg_scenEd.ParentEXEname = parentExeTIWeb;
                lg_scenEd.TEXTID = usaTextId;
                lg_scenEd.ParentLang = currLang;
                lg_scenEd.Modal = modal;
                lg_scenEd.ProjectName = title;
                bool enabledBabelFish = false;
                if (IsBabelFishBased())
                {
                    lg_scenEd.GotoBusIN = 1;
                    lg_scenEd.MHZProjectFile = GetMHZPath();
                    lg_scenEd.KOGateway = 61;
                    lg_scenEd.SysAddressGateway = _61KOSysAddress;
                    enabledBabelFish = true;
                }
                lg_scenEd.EnabledBabelfish = enabledBabelFish;
            }
        }

        /// <summary>
        /// Makes the CSV.
        /// </summary>
        /// <param name="defaultPath">The defaultPath.</param>
        internal void MakeCSV(string defaultPath)
        {
            // If the user cancels the dialog, the method returns before any editor is built.
            // Otherwise the export runs on a new editor, which is released before the result is
            // shown.
            try
            {
                using (var dlgSave = new System.Windows.Forms.SaveFileDialog())
                {

                    string fileToSave;

                    dlgSave.InitialDirectory = defaultPath;

                    string filter = Localize.GetString("editorScenari.csvExport.fileFilter");
                    // When the looked-up filter text begins with "NOSTRING", a fixed CSV filter is
                    // used instead.
                    if (filter.StartsWith("NOSTRING")) { filter = "(*.csv)|*.csv"; }
                    dlgSave.Filter = filter;

                    var result = dlgSave.ShowDialog();

                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        fileToSave = dlgSave.FileName;
                    }
                    else
                    {
                        return;
                    }

                    // Builds the editor with the same settings a show uses, but it is never shown;
                    // only MAKECSV is called on it.
                    CreateEditorScenario();

                    string fileToOpen = _parameter.EditorScenario.FileToOpen;
                    // Stays -1 when the brand matches neither branch, which leads to the generic
                    // error message below.
                    int MAKECSV_RetVal = -1;
                    if (BrandHelper.IsBrandCalraVia(_brand))
                    {
                        MAKECSV_RetVal = bt_scenEd.MAKECSV(ref fileToOpen, ref fileToSave);
                    }
                    else if (BrandHelper.IsBrandCalberix(_brand))
                    {
                        MAKECSV_RetVal = lg_scenEd.MAKECSV(ref fileToOpen, ref fileToSave);
                    }

                    string caption = Localize.GetString("editorScenari.csvExport.caption");
                    string message = Localize.GetString("editorScenari.csvExport.exportKO");
                    System.Windows.Forms.MessageBoxIcon bxIcon = System.Windows.Forms.MessageBoxIcon.Error;
                    // Code 0 gives the success message with an Information icon. Codes 1, 2 and 3
                    // pick specific messages, with 2 and 3 sharing one. Code 4, -1 and any other
                    // value keep exportKO with the Error icon.
                    switch (MAKECSV_RetVal)
                    {
                        case 0:
                            message = Localize.GetString("editorScenari.csvExport.exportOk");
                            bxIcon = System.Windows.Forms.MessageBoxIcon.Information;
                            break;
                        case 1:
                            message = Localize.GetString("editorScenari.csvExport.exportKO.collectionNotFound");
                            break;
                        case 2:
                            message = Localize.GetString("editorScenari.csvExport.exportKO.collectionIncomplete");
                            break;
                        case 3:
                            message = Localize.GetString("editorScenari.csvExport.exportKO.collectionIncomplete");
                            break;
                        case 4:
                            break;
                    }

                    // The editor is released before the modal message box, so it is not held while
                    // the box waits for the user.
                    if (BrandHelper.IsBrandCalraVia(_brand))
                    {
                        DisposeBTScenEd();
                    }
                    else if (BrandHelper.IsBrandCalberix(_brand))
                    {
                        DisposeLGScenEd();
                    }
                    System.Windows.Forms.MessageBox.Show(null, message, caption, System.Windows.Forms.MessageBoxButtons.OK, bxIcon);
                }
            }
            catch(Exception ex)
            {
                // An editor left by an export that failed is released here.
                LogException("[EditorScenarioManager][MakeCSV]", ex);
                // Unlike ShowEditorScenario, this path logs the original error before replacing
                // it.
                Dispose();
                if (ex is BTException) { throw ex; }
                throw new BTException(Localize.GetString("err.UnableInitEditorScenario"));
            }
        }

        /// <summary>
        /// Disposes this instance.
        /// </summary>
        internal void Dispose()
        {
            // Releases both editors whatever the brand; it can be called repeatedly because each
            // helper skips a null field.
            try
            {
                DisposeBTScenEd();
                DisposeLGScenEd();
            }
            catch( Exception ex)
            {
                LogException("[EditorScenarioManager][Dispose]", ex);
                throw ex;
            }
        }

        private void DisposeLGScenEd()
        {
            if (lg_scenEd != null)
            {
                // ReleaseComObject drops the runtime callable wrapper reference at once instead of
                // waiting for garbage collection; an editor that is not a COM object is left to it.
                if (Marshal.IsComObject(lg_scenEd)) { Marshal.ReleaseComObject(lg_scenEd); }
                // Clearing the field stops a later Dispose or CreateEditorScenario from releasing
                // the same wrapper a second time.
                lg_scenEd = null;
            }
        }

        private void DisposeBTScenEd()
        {
            if (bt_scenEd != null)
            {
                if (Marshal.IsComObject(bt_scenEd)) { Marshal.ReleaseComObject(bt_scenEd); }
                bt_scenEd = null;
            }
        }

        internal void Set61KoSysAddress(string sysAddress)
        {
            int address;
            // For example, "12" stores 12, while "abc", null or a number outside the Int32 range
            // leaves the previous value unchanged.
            if (Int32.TryParse(sysAddress, out address))
            {
                _61KOSysAddress = address;
            }
        }

        internal void Reset61KoSysAddress()
        {
            // Editors built after this call get the sentinel again instead of the last parsed
            // address.
            _61KOSysAddress = default61KOSysAddress;
        }

        #endregion

        #region Private Methods

        private void Log(string message)
        {
            // With no subscriber the message is dropped.
            if (LogRequired != null)
            {
                LogRequired(this, message);
            }
        }

        private void LogException(string sourceDescription, Exception ex)
        {
            // With no subscriber nothing is logged, but callers still raise the exception again
            // afterwards.
            if (LogExceptionRequired != null)
            {
                LogExceptionRequired(this, sourceDescription, ex);
            }
        }

        /// <summary>
		/// Whether the editor scenario is currently shown
		/// </summary>
        private bool _isEditorScenarioRunning;

        /// <summary>
		/// Wrapper on the shared EditorScenario COM Object
		/// </summary>
        private OEditor40.Edit bt_scenEd = null;

        /// <summary>
		/// Wrapper on the shared EditorScenario COM Object
		/// </summary>
        private ODesigner40.Edit lg_scenEd = null;
        
        /// <summary>
        /// Null until SetParameter receives a non-null parameter; the editor settings and the
        /// closed event read it.
        /// </summary>
        private Parameter _parameter = null;

        private string _tmpMhzPath = null;

        private string _mhzPath = null;
        #endregion
    }
}
