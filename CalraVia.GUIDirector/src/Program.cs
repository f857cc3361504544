using System;
using System.Windows.Forms;

namespace CalraVia.GUIDirector
{
    internal static class Program
    {
        /// <summary>
        /// The main program: the director starts the modules and shows the main window.
        /// </summary>
        [STAThread]
        private static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            Director director = new Director();
            director.ErrorCollected += Director.ShowError;
            try
            {
                director.Start();
            }
            catch (Exception ex)
            {
                Director.ShowError(director, ex, false);
                return;
            }

            director.Run();
        }
    }
}
