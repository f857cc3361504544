using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.BTValidityManager.Gui;
using CalraVia.BTValidityManager.Localization;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIMasterCommon;

namespace CalraVia.BTValidityManager
{
    /// <summary>
    /// Hands on the validity item of the row the user double clicked.
    /// </summary>
    public delegate void ValidityItemDoubleClickEventHandler(ValidityItem item);

    /// <summary>
    /// The validity list of the main window: it shows every item of the latest validation result
    /// (the rules validator's and the components' custom errors) and tells its host which item the
    /// user double clicked, so the host can go to it.
    /// </summary>
    public class ValidityManager : GUIMasterModule
    {
        #region Fields

        private readonly BTValidityControl _validityGUI;
        private readonly Logger _myLogger;
        private ProjectValidityGroup _prjValidity = new ProjectValidityGroup();

        private event ErrorCollectedEventHandler ErrorCollectedEvent;

        #endregion

        #region Singleton members

        private static readonly object _lockObj = new object();

        private static ValidityManager _instance = null;

        private ValidityManager(TxtResourceManager master, string language, string logPath, int logLevel)
        {
            _myLogger = new Logger(logPath, "BTValidityManager", logLevel);
            Localize.InitLanguage(language, master);

            _validityGUI = new BTValidityControl();
            _validityGUI.ItemDoubleClick += new ValidityItemDoubleClickEventHandler(ValidityGUI_ItemDoubleClick);
        }

        /// <summary>
        /// Arguments are used only on the first call; later calls return the existing instance.
        /// </summary>
        public static ValidityManager GetInstance(TxtResourceManager master, string language, string logPath, int logLevel)
        {
            lock (_lockObj)
            {
                return _instance ?? (_instance = new ValidityManager(master, language, logPath, logLevel));
            }
        }

        #endregion

        #region Events

        public override event ErrorCollectedEventHandler ErrorCollected
        {
            add { ErrorCollectedEvent += value; }
            remove { ErrorCollectedEvent -= value; }
        }

        /// <summary>
        /// Raised on a double click on a row, with the item of that row.
        /// </summary>
        public event ValidityItemDoubleClickEventHandler ValidityItemDoubleClick;

        #endregion

        #region Public members

        /// <summary>
        /// The list control, placed by the host in its window.
        /// </summary>
        public Control BTValidityGUI
        {
            get { return _validityGUI; }
        }

        /// <summary>
        /// Shows the items of a validation result in place of the previous ones. It may be called
        /// from any thread (the rules validator reports from its own): the list is filled on the
        /// thread of the control.
        /// </summary>
        public void ProjectValidated(ProjectValidityGroup prjValidity)
        {
            if (_validityGUI.InvokeRequired)
            {
                _validityGUI.Invoke(new Action<ProjectValidityGroup>(ProjectValidated), prjValidity);
                return;
            }

            try
            {
                List<ValidityItem> items = ProjectValidityUtility.GetValidityItems(prjValidity.GetProjectValidityList());
                _myLogger.Log("[ValidityManager][ProjectValidated] {0} items", items.Count);

                _prjValidity = prjValidity;
                _validityGUI.ShowItems(items);
            }
            catch (Exception exception)
            {
                _myLogger.LogException("[ValidityManager][ProjectValidated]", exception);
                CollectException(exception is BTException ? exception : new BTException(Localize.GetString("err.UnableShowValidity")));
            }
        }

        /// <summary>
        /// False while the latest result holds an error or a blocking item.
        /// </summary>
        public bool IsProjectValid()
        {
            return _prjValidity.IsProjectValid();
        }

        /// <summary>
        /// Relabels the list (columns and severities) in the new language.
        /// </summary>
        public void ChangeLanguage(string langCode, TxtResourceManager masterResource)
        {
            Localize.InitLanguage(langCode, masterResource);
            _validityGUI.RefreshTexts();
        }

        #endregion

        #region Private members

        private void ValidityGUI_ItemDoubleClick(ValidityItem item)
        {
            _myLogger.Log("[ValidityManager][ItemDoubleClick] {0}", item.Leaf);
            if (ValidityItemDoubleClick != null)
                ValidityItemDoubleClick(item);
        }

        private void CollectException(Exception exception)
        {
            // With no subscriber the exception is rethrown to the caller.
            if (ErrorCollectedEvent != null)
                ErrorCollectedEvent(this, exception);
            else
                throw exception;
        }

        #endregion
    }
}
