using System;
using System.Windows.Forms;

namespace WorkflowSample
{
    static class Program
    {
        /// <summary>
        ///  The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Main runs on an STA thread, as Windows Forms and the COM components require.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new frmWorkflowSample());
        }
    }   
}
