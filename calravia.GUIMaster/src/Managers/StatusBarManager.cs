/*
 * Drives a status bar with named panels that show the language, file status icon, file name,
 * project validity icon and a progress bar. It is a singleton, created by the first GetInstance
 * call, which must pass a status bar. One embedded ProgressBar serves two modes: a counted
 * progress bar (StartProgressWait, ReportProgress, StopProgressWait) and a marquee
 * (StartRotatingBar, StopRotatingBar). Starting either mode overrides the style set by the other.
 * Only ReportProgress can be called from another thread.
 */
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.GUIMasterCommon;
using calravia.GUIMaster.Utilities;

namespace calravia.GUIMaster.Managers
{
    internal class StatusBarManager
    {
        #region Singleton members

        private static readonly object _lockObj = new object();

        private static StatusBarManager _instance = null;

        /// <summary>
        /// The progress panel is made visible while its embedded ProgressBar starts hidden; the
        /// start methods later show only the bar.
        /// </summary>
        private StatusBarManager(Janus.Windows.UI.StatusBar.UIStatusBar statusBar)
        {
            _statusBar = statusBar;
            this.SetLanguageId();

            _statusBar.Panels["ProgressBar"].Visible = true;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Visible = false;
        }

        /// <summary>
        /// The null check matters only when no instance exists yet; once created, the argument is
        /// ignored.
        /// </summary>
        internal static StatusBarManager GetInstance(Janus.Windows.UI.StatusBar.UIStatusBar statusBar)
        {
            lock (_lockObj)
            {
                if (_instance == null)
                {
                    if (statusBar == null)
                        throw new BTException(GenericUtilities.GetString("err.internalError"));

                    _instance = new StatusBarManager(statusBar);
                }
            }

            return _instance;
        }

        /// <summary>
        /// Releases the singleton instance.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }
        #endregion Singleton members

        #region Properties
        private readonly Janus.Windows.UI.StatusBar.UIStatusBar _statusBar;

        #endregion Properties

        #region Methods

        internal void SetLanguageId()
        {
            if (System.Threading.Thread.CurrentThread.CurrentUICulture == null)
                return;

            _statusBar.Panels["LanguageId"].Text = GenericUtilities.GetLanguageNameFromCode(GenericUtilities.AppLanguage);
        }

        /// <summary>
        /// ProjectStatus.None means keep the current icon and null means keep the current name, so
        /// callers can update one part alone. An empty string clears the name.
        /// </summary>
        internal void UpdateStatusBar(ProjectStatus projectStatus, string fileName)
        {
            if (projectStatus != ProjectStatus.None)
                this.SetFileStatus(projectStatus);
            
            if (fileName != null)
                this.SetFileName(fileName);
        }
        
        internal void UpdateValidityIcon(bool isProjectValid)
        {
            _statusBar.Panels["ProjectValidity"].Image = isProjectValid ? Resources.GenericRes.projectValid : Resources.GenericRes.projectNotValid;
        }

        /// <summary>
        /// The NotSaved bit wins over everything else. SavedModified and Saved must match exactly,
        /// and any other value leaves the icon unchanged.
        /// </summary>
        private void SetFileStatus(ProjectStatus status)
        {
            if ((status & ProjectStatus.NotSaved) == ProjectStatus.NotSaved)
                _statusBar.Panels["FileStatus"].Image = Resources.GenericRes.notSaved;
            else if (status == ProjectStatus.SavedModified)
                _statusBar.Panels["FileStatus"].Image = Resources.GenericRes.savedModified;
            else if (status == ProjectStatus.Saved)
                _statusBar.Panels["FileStatus"].Image = Resources.GenericRes.saved;
        }

        private void SetFileName(string fileName)
        {
            _statusBar.Panels["FileName"].Text = fileName;
        }

        /// <summary>
        /// Resets the bar to 0 within 0 to prgMaxValue and shows it. For example, with 200, a later
        /// ReportProgress(50) fills a quarter of the bar.
        /// </summary>
        internal void StartProgressWait(int prgMaxValue)
        {
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Style = ProgressBarStyle.Continuous;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Maximum = prgMaxValue;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Minimum = 0;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Value = 0;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Visible = true;
        }

        internal void StopProgressWait()
        {
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Value = 0;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Visible = false;
        }

        private delegate void ReportProgressCallBack(int prgValue);

        /// <summary>
        /// This may be called from worker threads. The call is marshalled to the UI thread and
        /// blocks until it has run there.
        /// </summary>
        internal void ReportProgress(int prgValue)
        {
            if (_statusBar.InvokeRequired)
            {
                ReportProgressCallBack rpcb = new ReportProgressCallBack(this.ReportProgress);
                _statusBar.Invoke(rpcb, new object[] { prgValue });
                return;
            }

            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Value = prgValue;
        }

        internal void StartRotatingBar()
        {
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Style = ProgressBarStyle.Marquee;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Visible = true;
        }

        /// <summary>
        /// Restores Continuous style, so a later counted progress run does not start as a marquee.
        /// </summary>
        internal void StopRotatingBar()
        {
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Style = ProgressBarStyle.Continuous;
            (_statusBar.Panels["ProgressBar"].Control as ProgressBar).Visible = false;
        }
        #endregion Methods
    }
}
