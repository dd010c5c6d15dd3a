using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

namespace IS2000Common.VB6
{
    /// <summary>
    /// COM-visible so legacy components can start and stop one program per instance.
    /// </summary>
    [ComVisible(true)]
    [Guid("76A8874C-F8C2-40DA-A320-15F62603139B")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ProcessStarter : IProcessStarter
    {
        private static readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
        private static readonly IntPtr HWND_NOTOPMOST = new IntPtr(-2);
        private const UInt32 SWP_SHOWWINDOW = 0x0040;

        private Process _procToRun;
        private bool _running;

        #region Constructor
        /// <summary>
        /// Default constructor
        /// </summary>
        public ProcessStarter()
        {
            Path = string.Empty;
            Args = null;
            RunHidden = false;
            ShellExecute = false;
            _running = false;
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Path and name of file to be executed.
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// Any comand line arguments to pass to the file executed.
        /// </summary>
        public string Args { get; set; }

        /// <summary>
        /// Whether or not the window is to be hidden from the user.
        /// </summary>
        public bool RunHidden { get; set; }

        /// <summary>
        /// Sets whether or not to use windows shell interpreter to launch a file.
        /// </summary>
        public bool ShellExecute { get; set; }

        #endregion
        #region Public Methods

        /// <summary>
        /// Starts the process of executing the file.  Detects whether or not the process is already running and sets outputs accordingly.
        /// </summary>
        public void StartProcess()
        {
            try
            {
                // Starts only once per instance; after StopProcess _procToRun stays set, so a
                // second start on the same object does nothing.
                if (_procToRun == null && !_running)
                {
                    ProcessStartInfo procInfo = new ProcessStartInfo();
                    procInfo.FileName = Path;
                    procInfo.Arguments = Args;
                    procInfo.RedirectStandardInput = false;
                    procInfo.RedirectStandardOutput = false;
                    procInfo.CreateNoWindow = RunHidden;
                    procInfo.UseShellExecute = ShellExecute;

                    _procToRun = new Process();
                    _procToRun.StartInfo = procInfo;
                    // Set before Start, so if Start throws the instance still counts as running
                    // and cannot retry.
                    _running = true;
                    _procToRun.Start();
                    if (RunHidden == false)
                    {
                        // Waits up to about ten seconds (100 × 100 ms) for a main window to
                        // appear.
                        for (int i = 0; i < 100; i++)
                        {
                            Thread.Sleep(100);
                            _procToRun.Refresh();
                            if (_procToRun.MainWindowHandle != IntPtr.Zero)
                            {
                                break;
                            }
                        }
                    }
                    // Runs even when hidden or when no window was found, in which case the handle
                    // is zero.
                    ShowWindow(_procToRun.MainWindowHandle, 5);

                    // Flags 3 keep the current position and size while making the window topmost.
                    SetWindowPos(_procToRun.MainWindowHandle, HWND_TOPMOST, 0,0,0,0, 3);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(Enums.ISLoggingLevel.ERROR, ex);
            }
        }

        /// <summary>
        /// Stops the process of executing the file.  Just kills the process.
        /// </summary>
        public void StopProcess()
        {
            try
            {
                if (_procToRun != null && _running)
                {
                    // Cleared before Kill, so a failed Kill still leaves the instance marked
                    // stopped.
                    _running = false;
                    _procToRun.Kill();
                    _procToRun.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(Enums.ISLoggingLevel.ERROR, ex);
            }
        }
        #endregion
        
        [DllImport("user32.dll")]
        private static extern bool ShowWindow(IntPtr hWnd, Int32 nCmdShow);

        [DllImport("user32.dll")]
        private static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int x, int y, int cx, int cy, 
            uint uFlags);
    }
}
