using System;
using System.Windows.Forms;

namespace Multi_Threaded_Bach_Converter
{
    /// <summary>
    /// Provides the Multi-Threaded Converter C# Sample program.
    /// </summary>
    internal static class Program
    {
        #region Methods (1) 

        /// <summary>
        /// Main entry point for sample.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try
            {
                // Determine that only one instance of this sample is running.
                // (Can run two or more instances if they are in different sessions/consoles.)
                bool createdNew;
                // The out value is true only when this call created the mutex. A name without a
                // "Global\" prefix is per session, which is why other sessions can run their own
                // copy.
                System.Threading.Mutex instanceCheckMutex = new System.Threading.Mutex(false, "MULTI_THREAD_C_SHARP_MUTEX", out createdNew);
                if (!createdNew)
                {
                    MessageBox.Show("The Multi-Threaded Converter C# Sample is already running.", "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    return;
                }

                Application.EnableVisualStyles();
                // Blocks until the main form closes.
                Application.Run(new Form1());
                // Keeps the mutex reachable until Run returns, so it is not collected while the
                // window is open and a second copy cannot start.
                GC.KeepAlive(instanceCheckMutex);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: Main: " + ex.Message, "Multi-Threaded Converter C# Sample", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        #endregion Methods 
    }
}
