/*
 * COM-visible interfaces with fixed GUIDs for VB6 callers: one returns a GUID string, the other
 * configures a process and starts or stops it.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;

namespace IS2000Common.VB6
{
    [ComVisible(true)]
    [Guid("AD354D4D-9CB1-4AF0-A068-3B468A5B2466")]
    public interface IVBHelper
    {
        string GetGuid();
    }

    [ComVisible(true)]
    [Guid("25CB52A9-DEC1-4A2A-ADAC-E7244D392F8B")]
    public interface IProcessStarter
    {
        string Path { get; set; }

        string Args { get; set; }

        bool RunHidden { get; set; }

        bool ShellExecute { get; set; }

        void StartProcess();

        void StopProcess();
    }
}
