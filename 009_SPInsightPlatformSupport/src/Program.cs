using System;
using System.Windows.Forms;

namespace SPInsightPlatformSupport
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
            // The form's Load handler does all the work, and the app ends when the form closes.
            Application.Run(new SPInsightPlatformSupport());
        }
    }
}
