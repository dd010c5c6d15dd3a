using System;
using System.Runtime.InteropServices;
using System.Diagnostics;


namespace Dorvevia.ScpdNet.Wrapper
{
    ////////////////////////////////////////////////////////////////////////
    //
    // Support DLL Functions
    //
    /// <summary>
    /// This class provides access to the native functions in the SCPDLL.
    /// </summary>
    public class SCPConfig
    {
        // DLL kernel32.dll
        [DllImport("kernel32.dll")]
        public static extern IntPtr LoadLibrary(string lpFileName);

        [DllImport("kernel32.dll")]
        public static extern IntPtr FreeLibrary(IntPtr library);

        [DllImport("kernel32.dll")]
        public static extern IntPtr GetProcAddress(IntPtr hModule, String FunctionName);

        #region scpCfgCmndEx
        /// <summary>
        /// This method provides the equivalent function to scpcfg
        /// ( scpCfgCmnd ) for command codes that have an associated data buffer.
        /// </summary>
        /// <param name="command">SCP config command code.</param>
        /// <param name="_obj">The object containing the arguments.</param>
        public bool scpCfgCmndEx(Int16 command, IConfigCommand _obj)
        {
            bool bResult = false;

            try
            {
                Int32 CfgCmndBufferSize = SizeofCfgCmnd();

                IntPtr pConfigCmnd = Marshal.AllocHGlobal(CfgCmndBufferSize);

                Marshal.WriteInt16(pConfigCmnd, command);
                Marshal.WriteInt16(pConfigCmnd, 2, 0);

#if DEBUG_X86_64
                IntPtr pConfigData = (IntPtr)(pConfigCmnd.ToInt64() + (Int32)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer"));
#else
                IntPtr pConfigData = (IntPtr)((Int32)pConfigCmnd + (Int32)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer"));
#endif
                
                switch (command)
                {
                    //Do not attempt to write any structures across.  SIO commands to come later.
                    case 118:
                        break;
                    default:
                        Marshal.StructureToPtr(_obj, pConfigData, true);
                        break;
                }

                bResult = SCPDLL.scpCfgCmnd(pConfigCmnd);

                Marshal.FreeHGlobal(pConfigCmnd);
            }
            catch (ArgumentNullException nullArg)
            {
                throw new ArgumentNullException(nullArg.Message);
            }
            catch (OutOfMemoryException outMem)
            {
                Debug.WriteLine("ERROR: scpCfgCmndEx");
                Debug.WriteLine("INFO: " + outMem.Message);

                throw outMem;
            }

            return bResult;
        }//scpCfgCmndEx
        #endregion

        #region scpCfgCmndEx Action Structure
        /// <summary>
        /// This method provides the equivalent function to scpcfg
        /// ( scpCfgCmnd ) for command codes that have an associated data buffer.
        /// </summary>
        /// <param name="command">SCP config command code.</param>
        /// <param name="commandStruct">The object containing the arguments.</param>
        public bool scpCfgCmndEx(Int16 command, CC_ACTN commandStruct)
        {
            bool bResult = false;

            if (commandStruct == null)
            {
                return false;
            }

            if (command == 118)
            {
                IntPtr pConfigCmnd;
                Int32 CfgCmndBufferSize = SizeofCfgCmnd();

                try
                {
                    //Allocate all the memory needed.
                    pConfigCmnd = Marshal.AllocHGlobal(CfgCmndBufferSize);
                }
                catch (OutOfMemoryException me)
                {
                    throw me;
                }

                try
                {
                    Marshal.WriteInt16(pConfigCmnd, command);
                    Marshal.WriteInt16(pConfigCmnd, 2, 0);

#if DEBUG_X86_64
                    IntPtr pConfigData = (IntPtr)(pConfigCmnd.ToInt64() + 
                        (Int32)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer"));
#else                    
                    IntPtr pConfigData = (IntPtr)((Int32)pConfigCmnd + (Int32)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer"));
#endif

                    //Write out the header to the buffer.
                    Marshal.StructureToPtr(commandStruct.hdr, pConfigData, true);
#if DEBUG_X86_64
                    IntPtr pConfigAction = (IntPtr)(pConfigData.ToInt64() + (Int32)Marshal.OffsetOf(typeof(CC_ACTN_HDR), "arg"));
#else
                    IntPtr pConfigAction = (IntPtr)((Int32)pConfigData + (Int32)Marshal.OffsetOf(typeof(CC_ACTN_HDR), "arg"));
#endif

                    switch (commandStruct.hdr.action_type)
                    {
                        case (Int16)CC_ACTN_TYPES.CA_MP_MASK:
                            Marshal.StructureToPtr(commandStruct.mp_mask, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_CP_CTL:
                            Marshal.StructureToPtr(commandStruct.cp_ctl, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_ACR_MODE:
                            Marshal.StructureToPtr(commandStruct.acr_mode, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_FO_MASK:
                            Marshal.StructureToPtr(commandStruct.fo_mask, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_HO_MASK:
                            Marshal.StructureToPtr(commandStruct.ho_mask, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_UNLOCK:
                            Marshal.StructureToPtr(commandStruct.unlock, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_PROC:
                            Marshal.StructureToPtr(commandStruct.proc, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_TV_CTL:
                            Marshal.StructureToPtr(commandStruct.tv_ctl, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_TZ_CTL:
                            Marshal.StructureToPtr(commandStruct.tz_ctl, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_LED_MODE:
                            Marshal.StructureToPtr(commandStruct.led_mode, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_APB_FREE:
                            Marshal.StructureToPtr(commandStruct.apb_free, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_DIAL_STR:
                            Marshal.StructureToPtr(commandStruct.dial_str, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_HEXOUT:
                            Marshal.StructureToPtr(commandStruct.hexout, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_MPG_SET:
                            Marshal.StructureToPtr(commandStruct.mpg_set, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_MPG_TEST_MASK:
                            Marshal.StructureToPtr(commandStruct.mpg_test_mask, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_MPG_TEST_ACTIVE:
                            Marshal.StructureToPtr(commandStruct.mpg_test_active, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_AREA_SET:
                            Marshal.StructureToPtr(commandStruct.area_set, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_ACR_ABORT:
                            Marshal.StructureToPtr(commandStruct.acr_abort, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_RLED_TMP:
                            Marshal.StructureToPtr(commandStruct.rled_tmp, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_LCD_TEXT:
                            Marshal.StructureToPtr(commandStruct.lcd_text, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_DIAL_STR_ALT:
                            Marshal.StructureToPtr(commandStruct.dial_str_alt, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_IPS_SET:
                            Marshal.StructureToPtr(commandStruct.ips_set, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_DELAY:
                            Marshal.StructureToPtr(commandStruct.delay, pConfigAction, true);
                            break;

                        case (Int16)CC_ACTN_TYPES.CA_CP_FTYPE:
                            //Do not write any data.  This is done elsewhere.
                            break;
                    }//switch

                    bResult = SCPDLL.scpCfgCmnd(pConfigCmnd);
                }
                finally
                {
                    Marshal.FreeHGlobal(pConfigCmnd);
                }
            }

            return bResult;
        }//scpCfgCmndEx
        #endregion


        #region scpCfgCmnd SIO command overload
        /// <summary>
        /// This method provides the equivalent function to scpcfg
        /// ( scpCfgCmnd ) for command codes that have an associated data buffer.
        /// </summary>
        /// <param name="command">SCP config command code.</param>
        /// <param name="commandStruct">The object containing the arguments.</param>
        public bool scpCfgCmndEx(Int16 command, CC_SIOCOMMAND commandStruct)
        {
            bool bResult = false;
            Int32 CfgCmndBufferSize;

            try
            {
                if (commandStruct == null)
                {
                    return false;
                }

                if (command == 601)
                {
                    IntPtr pConfigCmndSIO;

                    CfgCmndBufferSize = SizeofCfgCmnd();

                    //Allocate all the memory needed.
                    pConfigCmndSIO = Marshal.AllocHGlobal(CfgCmndBufferSize);

                    Marshal.WriteInt16(pConfigCmndSIO, command);
                    Marshal.WriteInt16(pConfigCmndSIO, 2, 0);

#if DEBUG_X86_64
                    IntPtr pConfigSIOData = (IntPtr)(pConfigCmndSIO.ToInt64() + 
                        (Int32)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer"));
#else
                    IntPtr pConfigSIOData = (IntPtr)((Int32)pConfigCmndSIO + (Int32)Marshal.OffsetOf(typeof(CFG_CMND), "cfgCmndBuffer"));
#endif
                    //Write out the header to the buffer.
                    Marshal.StructureToPtr(commandStruct.hdr, pConfigSIOData, true);

#if DEBUG_X86_64
                    IntPtr pConfigSIOAction = (IntPtr)(pConfigSIOData.ToInt64() + 
                        (Int32)Marshal.OffsetOf(typeof(CC_SIOCOMMAND_HDR), "arg"));
#else
                    IntPtr pConfigSIOAction = (IntPtr)((Int32)pConfigSIOData + 
                        (Int32)Marshal.OffsetOf(typeof(CC_SIOCOMMAND_HDR), "arg"));
#endif

                    switch (commandStruct.hdr.nSioCommand)
                    {
                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_RTIME:
                            Marshal.StructureToPtr(commandStruct.rtime, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_ICVT:
                            Marshal.StructureToPtr(commandStruct.icvt, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_ICFG:
                            Marshal.StructureToPtr(commandStruct.icfg, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_OCFG:
                            Marshal.StructureToPtr(commandStruct.ocfg, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_RCFG:
                            Marshal.StructureToPtr(commandStruct.rcfg, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_CFMT:
                            Marshal.StructureToPtr(commandStruct.cfmt, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_OLR_CFG:
                            Marshal.StructureToPtr(commandStruct.olrcfg, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_OLR_LED:
                            Marshal.StructureToPtr(commandStruct.olrled, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_HEXLOAD:
                            Marshal.StructureToPtr(commandStruct.hexload, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_DIRCMND:
                            Marshal.StructureToPtr(commandStruct.dircmnd, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_OCTL:
                            Marshal.StructureToPtr(commandStruct.octl, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_RLCTL:
                            Marshal.StructureToPtr(commandStruct.rlctl, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_RBCTL:
                            Marshal.StructureToPtr(commandStruct.rbctl, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_RDTEXT:
                            Marshal.StructureToPtr(commandStruct.rdtext, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_OCTL2:
                            Marshal.StructureToPtr(commandStruct.octl2, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_SET_VIN_GRP_STATE:
                            Marshal.StructureToPtr(commandStruct.octl2, pConfigSIOAction, true);
                            break;

                        case (Int16)CC_SIOCOMMAND_TYPE.SIO_COM_CLR_VIN_GRP_STATE:
                            break;
                    }

                    bResult = SCPDLL.scpCfgCmnd(pConfigCmndSIO);

                    Marshal.FreeHGlobal(pConfigCmndSIO);
                }//if
            }
            catch (OutOfMemoryException me)
            {
                Debug.WriteLine("ERROR: scpCfgCmndEx");
                Debug.WriteLine("INFO: " + me.Message);

                throw me;
            }

            return bResult;
        }//scpCfgCmndEx
        #endregion

        #region scpCfgCmnd Overload
        /// <summary>
        /// This method provides the equivalent function to scpcfg.
        /// ( scpCfgCmnd ) for command codes without data.
        /// </summary>
        /// <param name="command">SCP config command code without data.</param>
        /// <returns>BOOL</returns>
        public bool scpCfgCmndEx(Int16 command)
        {
            bool bResult = false;

            try
            {
                Int32 CfgCmndBufferSize = SizeofCfgCmnd();

                IntPtr pConfigCmnd = Marshal.AllocHGlobal(CfgCmndBufferSize);

                Marshal.WriteInt16(pConfigCmnd, command);

                bResult = SCPDLL.scpCfgCmnd(pConfigCmnd);

                Marshal.FreeHGlobal(pConfigCmnd);
            }
            catch (OutOfMemoryException outMem)
            {
                Debug.WriteLine("ERROR: scpCfgCmndEx");
                Debug.WriteLine("INFO: " + outMem.Message);
                
                throw outMem;
            }

            return bResult;
        }//scpCfgCmndEx
        #endregion


        #region Marshalling functions

        /// <summary>
        /// Provides the size of a given action structure.  Note the unused action
        /// structures are not marshalled and will return -1.
        /// </summary>
        /// <param name="actnStruct">The object contains to determined.</param>
        /// <returns>INT32</returns>
        private Int32 GetSizeOfActionStruct(CC_ACTN actnStruct)
        {
            try
            {
                switch (actnStruct.hdr.action_type)
                {
                    case (Int16)CC_ACTN_TYPES.CA_MP_MASK:
                        return Marshal.SizeOf(actnStruct.mp_mask);
                    case (Int16)CC_ACTN_TYPES.CA_CP_CTL:
                        return Marshal.SizeOf(actnStruct.cp_ctl);
                    case (Int16)CC_ACTN_TYPES.CA_ACR_MODE:
                        return Marshal.SizeOf(actnStruct.acr_mode);
                    case (Int16)CC_ACTN_TYPES.CA_FO_MASK:
                        return Marshal.SizeOf(actnStruct.fo_mask);
                    case (Int16)CC_ACTN_TYPES.CA_HO_MASK:
                        return Marshal.SizeOf(actnStruct.ho_mask);
                    case (Int16)CC_ACTN_TYPES.CA_UNLOCK:
                        return Marshal.SizeOf(actnStruct.unlock);
                    case (Int16)CC_ACTN_TYPES.CA_PROC:
                        return Marshal.SizeOf(actnStruct.proc);
                    case (Int16)CC_ACTN_TYPES.CA_TV_CTL:
                        return Marshal.SizeOf(actnStruct.tv_ctl);
                    case (Int16)CC_ACTN_TYPES.CA_TZ_CTL:
                        return Marshal.SizeOf(actnStruct.tz_ctl);
                    case (Int16)CC_ACTN_TYPES.CA_LED_MODE:
                        return Marshal.SizeOf(actnStruct.led_mode);
                    case (Int16)CC_ACTN_TYPES.CA_APB_FREE:
                        return Marshal.SizeOf(actnStruct.apb_free);
                    case (Int16)CC_ACTN_TYPES.CA_DIAL_STR:
                        return Marshal.SizeOf(actnStruct.dial_str);
                    case (Int16)CC_ACTN_TYPES.CA_HEXOUT:
                        return Marshal.SizeOf(actnStruct.hexout);
                    case (Int16)CC_ACTN_TYPES.CA_MPG_SET:
                        return Marshal.SizeOf(actnStruct.mpg_set);
                    case (Int16)CC_ACTN_TYPES.CA_MPG_TEST_MASK:
                        return Marshal.SizeOf(actnStruct.mpg_test_mask);
                    case (Int16)CC_ACTN_TYPES.CA_MPG_TEST_ACTIVE:
                        return Marshal.SizeOf(actnStruct.mpg_test_active);
                    case (Int16)CC_ACTN_TYPES.CA_AREA_SET:
                        return Marshal.SizeOf(actnStruct.area_set);
                    case (Int16)CC_ACTN_TYPES.CA_ACR_ABORT:
                        return Marshal.SizeOf(actnStruct.acr_abort);
                    case (Int16)CC_ACTN_TYPES.CA_RLED_TMP:
                        return Marshal.SizeOf(actnStruct.rled_tmp);
                    case (Int16)CC_ACTN_TYPES.CA_LCD_TEXT:
                        return Marshal.SizeOf(actnStruct.lcd_text);
                    case (Int16)CC_ACTN_TYPES.CA_DIAL_STR_ALT:
                        return Marshal.SizeOf(actnStruct.dial_str_alt);
                    case (Int16)CC_ACTN_TYPES.CA_IPS_SET:
                        return Marshal.SizeOf(actnStruct.ips_set);
                    case (Int16)CC_ACTN_TYPES.CA_DELAY:
                        return Marshal.SizeOf(actnStruct.delay);
                    //Caller function has logic to skip these when marshalling out the data.
                    case (Int16)CC_ACTN_TYPES.CA_CP_FTYPE:
                        break;
                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                throw e;
            }

            return -1;
        }

        /// <summary>
        /// This function provides the size of the CFG_CMND structure needed
        /// to marshal across data.  It checks to see if the loaded DLL has the
        /// exported emulation of the sizeof() function.  If so, it uses this function.
        /// Otherwise it returns the byte count of hard coded 1052 bytes for the structure.
        /// In this case the just uses the VB.Net calling methods which is only going to
        /// be compatible with the 1.5 version of the SCPDLL.  The 2.0 version on changes
        /// the size of the buffer from 1052 bytes to something smaller.  This would be
        /// the only other way to get this information out of the native driver without
        /// FORCING the Wrapper Library to be in lock step with the versions of the native
        /// SCPD Library.
        /// </summary>
        /// <returns>INT32 of the configuration command buffer.</returns>
        private Int32 SizeofCfgCmnd()
        {
            Int32 CfgCmndBufferSize = 1052; //Hard coded 1.5 Size.
            IntPtr hModule;
            IntPtr ftnHandle;

            //Must do a LoadLibrary first because the SCPLoader in our world
            //is probably not loaded yet.  The Load library will up the reference
            //count on the DLL and then when the SCPLoader instiates it will not
            //unload it.
            hModule = LoadLibrary("scpd_net.dll");

            //See if the 2.0+ library is loaded and exports this.
            ftnHandle = GetProcAddress(hModule, "GetCfgCmndSize");

            if (ftnHandle != IntPtr.Zero)
            {
                CfgCmndBufferSize = SCPDLL.GetCfgCmndSize();
            }

            return CfgCmndBufferSize;
        }
        #endregion

    }//SCPConfig
}
