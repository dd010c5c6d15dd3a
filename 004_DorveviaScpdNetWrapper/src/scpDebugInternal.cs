using System;

namespace Dorvevia.ScpdNet.Wrapper
{
    /// <summary>
    /// Holds the window message numbers and debug-window style values for messages the native
    /// driver sends to the debug window; every constant here is private and nothing in this class
    /// reads them.
    /// </summary>
    class scpDebugInternal
    {
        //************************************
        //Win32 Messages used in SCP Debug
        //
        //WARNING: Make sure these DO NOT OVERLAP with any other system messages
        //defined.
        //
        //These are the messages SCPD_NET.DLL will send to the
        //DEBUG Window.  all contain WPARAM and LPARAM which
        //are described below each message.

        //Add to this to stay away from Microsoft Controlled messages
        private const Int32 WM_USER = 0x0400;

        //Set fields of the debug window.
        private const Int32 WM_SCP_SETDEBUG = WM_USER + 0x0065;

        //A poll made of the specified port.
        private const Int32 WM_SCP_POLL = WM_USER + 0x0066;

        //A command was sent to the specified port
        private const Int32 WM_SCP_COMMAND = WM_USER + 0x0067;

        //An acknowledge was sent to the specified port.
        private const Int32 WM_SCP_ACK = WM_USER + 0x0068;

        //A reply was sent to the specified port.
        private const Int32 WM_SCP_REPLY = WM_USER + 0x0069;

        //Generic message reply ( in ASCII ) to the debug window.
        private const Int32 WM_SCP_REPLY_RETURN = WM_USER + 0x006A;

        //Global message used for sending info out to the window.
        private const Int32 WM_SCP_MESSAGE = WM_USER + 0x006B;

        //Application command event.
        private const Int32 WM_SCP_APP_CMND = WM_USER + 0x006C;


        //Debug window styles.
        private const Int32 DBG_ERROR = 0x00010;
        /// <summary>
        /// Style values step by 0x10 from 0x10 to 0x50, so each one is a distinct value rather than
        /// a single bit; DBG_SCPCOM (0x30) equals DBG_ERROR and DBG_WARN combined, so these cannot
        /// be tested as flags.
        /// </summary>
        private const Int32 DBG_WARN = 0x00020;
        private const Int32 DBG_SCPCOM = 0x00030;
        private const Int32 DBG_STATUS = 0x00040;
        private const Int32 DBG_MESSAGE = 0x00050;

    }//scpDebugInternal
}
