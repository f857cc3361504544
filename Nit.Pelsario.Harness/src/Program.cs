using System;
using System.Linq;
using System.Windows.Forms;

namespace Nit.Pelsario.Harness
{
    static class Program
    {
        /// <summary>
        /// Starts the harness; the argument "log" (or -log, /log) turns on the link's log.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // so that the form's ThreadException handler is called instead of the default dialog
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            bool log = args.Any(a => a.TrimStart('-', '/').Equals("log", StringComparison.OrdinalIgnoreCase));
            Application.Run(new HarnessForm(log));
        }
    }
}
