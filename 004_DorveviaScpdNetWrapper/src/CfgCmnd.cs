using System;
using System.Runtime.InteropServices;

namespace Dorvevia.ScpdNet.Wrapper
{
    /// <summary>
    /// A configuration command's data, marshalled as is into CFG_CMND.cfgCmndBuffer by
    /// SCPConfig.scpCfgCmndEx(Int16, IConfigCommand); implementers are formatted structs or classes.
    /// </summary>
    public interface IConfigCommand
    {
    }

    /// <summary>
    /// The buffer handed to scpCfgCmnd: the command code, a zero word, then the command's data.
    /// 1052 bytes in all, the size SCPConfig assumes when the library does not export GetCfgCmndSize.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct CFG_CMND
    {
        public short command;
        public short reserved;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst=1048)]
        public byte[] cfgCmndBuffer;
    }

    public enum CC_ACTN_TYPES
    {
        CA_MP_MASK = 1,
        CA_CP_CTL,
        CA_ACR_MODE,
        CA_FO_MASK,
        CA_HO_MASK,
        CA_UNLOCK,
        CA_PROC,
        CA_TV_CTL,
        CA_TZ_CTL,
        CA_LED_MODE,
        CA_APB_FREE,
        CA_DIAL_STR,
        CA_HEXOUT,
        CA_MPG_SET,
        CA_MPG_TEST_MASK,
        CA_MPG_TEST_ACTIVE,
        CA_AREA_SET,
        CA_ACR_ABORT,
        CA_RLED_TMP,
        CA_LCD_TEXT,
        CA_DIAL_STR_ALT,
        CA_IPS_SET,
        CA_DELAY,
        CA_CP_FTYPE
    }

    /// <summary>
    /// Action header: the action's arguments are written from the offset of arg on.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct CC_ACTN_HDR
    {
        public short action_type;
        public int arg;
    }

    /// <summary>
    /// Arguments of an action on one object (point, door, group, ...): its number, a command and two values.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct ca_cmnd
    {
        public short nObject;
        public short nCommand;
        public short nArg1;
        public short nArg2;
    }

    /// <summary>
    /// Arguments of an action that carries text (dial string, LCD text, hex output).
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Ansi)]
    public struct ca_text
    {
        public short nObject;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=64)]
        public string text;
    }

    /// <summary>
    /// Config command 118: an action; hdr.action_type picks the member that is sent.
    /// </summary>
    public class CC_ACTN
    {
        public CC_ACTN_HDR hdr;
        public ca_cmnd mp_mask, cp_ctl, acr_mode, fo_mask, ho_mask, unlock, proc, tv_ctl, tz_ctl, led_mode, apb_free,
            mpg_set, mpg_test_mask, mpg_test_active, area_set, acr_abort, rled_tmp, ips_set, delay;
        public ca_text dial_str, hexout, lcd_text, dial_str_alt;
    }

    /// <summary>
    /// SIO command codes, the same numbers as enSioCommands where that names the command.
    /// </summary>
    public enum CC_SIOCOMMAND_TYPE
    {
        SIO_COM_RTIME = enSioCommands.enScRTime,
        SIO_COM_ICVT = enSioCommands.enScICvt,
        SIO_COM_ICFG = enSioCommands.enScICfg,
        SIO_COM_OCFG = enSioCommands.enScOCfg,
        SIO_COM_RCFG = enSioCommands.enScRCfg,
        SIO_COM_CFMT = enSioCommands.enScCFmt,
        SIO_COM_OLR_CFG = enSioCommands.enScOlCfg,
        SIO_COM_OLR_LED = enSioCommands.enScOlRLed,
        SIO_COM_HEXLOAD = enSioCommands.enScSioHexLoad,
        SIO_COM_DIRCMND = enSioCommands.enScDC,
        SIO_COM_OCTL = enSioCommands.enScOCtl,
        SIO_COM_RLCTL = enSioCommands.enScRLCtl,
        SIO_COM_RBCTL = enSioCommands.enScRBCtl,
        SIO_COM_RDTEXT = enSioCommands.enScRdTxt,
        SIO_COM_OCTL2 = enSioCommands.enScOctlArr,
        SIO_COM_SET_VIN_GRP_STATE = enSioCommands.enScxWRU + 1,
        SIO_COM_CLR_VIN_GRP_STATE
    }

    /// <summary>
    /// SIO command header: the command's arguments are written from the offset of arg on.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct CC_SIOCOMMAND_HDR
    {
        public short nSioCommand;
        public int arg;
    }

    /// <summary>
    /// Arguments of an SIO configuration command: the point it sets and two values.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack=4)]
    public struct sioc_cfg
    {
        public short nPoint;
        public short nMode;
        public short nArg1;
        public short nArg2;
    }

    [StructLayout(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Ansi)]
    public struct sioc_text
    {
        public short nReader;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst=64)]
        public string text;
    }

    /// <summary>
    /// Config command 601: a command to an SIO; hdr.nSioCommand picks the member that is sent.
    /// </summary>
    public class CC_SIOCOMMAND
    {
        public CC_SIOCOMMAND_HDR hdr;
        public sioc_rtime rtime;
        public icvt_table icvt;
        public sioc_cfg icfg, ocfg, rcfg, cfmt, olrcfg, dircmnd;
        public sioc_olrled olrled;
        public sioc_text hexload, rdtext;
        public sioc_octl octl;
        public sioc_rlctl rlctl;
        public sioc_rbctl rbctl;
        public sOutCmnd octl2;
    }
}
