using System.ComponentModel;
using System.Windows.Forms;

namespace CalraVia.GUI.CommonComponents.Misc
{
    /// <summary>
    /// Work that a ProgressForm runs on its background worker: it may report progress through the
    /// worker and leave a MyOperationResult in e.Result. It answers false when it did not complete.
    /// </summary>
    public delegate bool BackgroundOperationDelegate(Form parentForm, object[] args, BackgroundWorker worker, DoWorkEventArgs e);

    /// <summary>
    /// How a background operation ended.
    /// </summary>
    public enum Result
    {
        OK,
        CANCELED
    }

    /// <summary>
    /// The outcome a background operation leaves for its caller.
    /// </summary>
    public class MyOperationResult
    {
        public MyOperationResult(Result operationResult)
        {
            OperationResult = operationResult;
        }

        public Result OperationResult { get; private set; }
    }
}
