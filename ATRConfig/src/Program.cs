using System;
using System.Windows.Forms;

namespace ATRConfig
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Runs the settings window on this thread until it closes.
            Application.Run(new MainWindow());
        }
    }
}
