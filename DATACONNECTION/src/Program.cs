/*
 * Starts the main form only when no other copy holds the named mutex; a second launch brings the
 * running copy's window forward and exits instead. The mutex is taken with a zero timeout,
 * released after Application.Run returns, and closed in both cases.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Threading;
using System.Diagnostics;

namespace DATACONNECTION
{
    static class Program
    {
        const string APP_NAME = "DataConnectionForFsm31Application";

        [DllImport("user32.dll")]
        private static extern bool SetForegroundWindow(IntPtr hWnd);
        [DllImport("user32.dll")]
        private static extern bool ShowWindowAsync(IntPtr hWnd, int nCmdShow);
        [DllImport("user32.dll")]
        private static extern bool IsIconic(IntPtr hWnd);
        private const int SW_RESTORE = 9;

        static Mutex mutexObject;

        [STAThread]
        static void Main()
        {
            mutexObject = new Mutex(false, APP_NAME);

            // WaitOne(0) does not block; false means another process owns the mutex.
            if (mutexObject.WaitOne(0, false))
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.Run(new FormMain());

                mutexObject.ReleaseMutex();
            }
            else
            {
                // Previous process
                Process p = GetPreviousProcess();
                // A process that has no main window yet has a zero handle and is left alone.
                if (p != null && p.MainWindowHandle != IntPtr.Zero)
                {
                    WakeupWindow(p.MainWindowHandle);
                }
            }
            mutexObject.Close();
        }

        /// <summary>
        /// Restore window if iconic exists, and activate
        /// </summary>
        /// <param name="hWnd">Handle of window to restore</param>
        public static void WakeupWindow(IntPtr hWnd)
        {
            if (IsIconic(hWnd))
            {
                ShowWindowAsync(hWnd, SW_RESTORE);
            }

            SetForegroundWindow(hWnd);
        }

        /// <summary>
        /// Retrieve previous process
        /// </summary>
        /// <returns>Previous process</returns>
        public static Process GetPreviousProcess()
        {
            Process currentProc = Process.GetCurrentProcess();
            Process[] procList = Process.GetProcessesByName(currentProc.ProcessName);

            foreach (Process p in procList)
            {
                // A match needs the same executable path, compared ignoring case, so a different
                // program with the same process name is not chosen; the first match found is
                // returned.
                if (p.Id != currentProc.Id &&
                    String.Compare(p.MainModule.FileName, currentProc.MainModule.FileName, true) == 0)
                {
                    return p;
                }
            }

            // Not found.
            return null;
        }
    }
}
