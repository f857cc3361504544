using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;

namespace CalraVia.GUI.CommonComponents.Misc
{
    /// <summary>
    /// Modal wait dialog: it shows a message and a progress bar while a background worker runs the
    /// operation, and closes itself when the operation ends. The dialog exists before the work
    /// starts, so the operation can hand work to the dialog's thread through Invoke.
    /// </summary>
    public class ProgressForm : Form
    {
        private readonly BackgroundOperationDelegate _operation;
        private readonly Form _parentForm;
        private readonly object[] _args;
        private readonly BackgroundWorker _worker;
        private readonly ProgressBar _progressBar;
        private Exception _error;

        public ProgressForm(BTThemeParser theme, BackgroundOperationDelegate operation, Form parent, string message, params object[] args)
        {
            _operation = operation;
            _parentForm = parent;
            _args = args;

            Label messageLabel = new Label { Text = message, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
            _progressBar = new ProgressBar { Dock = DockStyle.Bottom, Height = 20, Minimum = 0, Maximum = 100 };
            Controls.Add(messageLabel);
            Controls.Add(_progressBar);

            Text = message;
            Tag = "standardForm";
            ClientSize = new Size(360, 90);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = parent != null ? FormStartPosition.CenterParent : FormStartPosition.CenterScreen;
            if (theme != null)
                theme.ApplyTheme(this);

            _worker = new BackgroundWorker { WorkerReportsProgress = true };
            _worker.DoWork += new DoWorkEventHandler(Worker_DoWork);
            _worker.ProgressChanged += new ProgressChangedEventHandler(Worker_ProgressChanged);
            _worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(Worker_RunWorkerCompleted);
            Shown += delegate { _worker.RunWorkerAsync(); };
        }

        /// <summary>
        /// The outcome of the operation, once the dialog has closed.
        /// </summary>
        public MyOperationResult Result { get; private set; }

        /// <summary>
        /// Shows the dialog until the operation ends; an error of the operation is thrown here,
        /// to the caller.
        /// </summary>
        public new DialogResult ShowDialog(IWin32Window owner)
        {
            DialogResult dialogResult = base.ShowDialog(owner);
            if (_error != null)
                throw _error;

            return dialogResult;
        }

        private void Worker_DoWork(object sender, DoWorkEventArgs e)
        {
            bool completed = _operation(_parentForm, _args, _worker, e);
            // An operation that leaves no outcome of its own ends as it answered.
            if (e.Result == null)
                e.Result = new MyOperationResult(completed ? Misc.Result.OK : Misc.Result.CANCELED);
        }

        private void Worker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            _progressBar.Value = e.ProgressPercentage;
        }

        private void Worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
                _error = e.Error;
            else
                Result = (MyOperationResult)e.Result;

            DialogResult = _error == null && Result.OperationResult == Misc.Result.OK ? DialogResult.OK : DialogResult.Cancel;
        }
    }
}
