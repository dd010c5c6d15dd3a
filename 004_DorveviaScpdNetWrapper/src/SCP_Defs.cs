/*
 * Defines limit constants, numeric command, reply and transaction codes, and fixed-layout structs
 * of short fields for interop marshaling. Each struct uses sequential layout, so its fields
 * marshal in declared order, and reordering or retyping a field changes the binary layout. With
 * only 2-byte fields, Pack=4 adds no padding, so each struct's size is two bytes per field.
 */
using System.Runtime.InteropServices;
using System.Runtime;

namespace Dorvevia.ScpdNet.Wrapper
{
/// <summary>
/// Several limits share a value (MAX_PORTS and MAX_SCPS are both 512), which enums allow, but
/// converting 512 back to a name gives only one of them, so use these only as numbers.
/// </summary>
public enum enScp_lim
{ 
	MAX_PORTS = 512,
	MAX_SCPS = 512,
	MAX_SIO_PER_SCP = 32,
	MAX_ACR_PER_SCP = 64,
	MAX_ALVL_STD = 6,
	MAX_ALVL_EXTD = 32,
    MAX_ALVL_128 = 128,
	MAX_PIN_STD = 8,
	MAX_PIN_EXTD = 15,
	MAX_ULVL = 8,
	MAX_FREEFORM_FIELDS = 8,
	MAX_FREEFORM_SIZE = 128,
	MAX_ICVT = 4,
	MAX_CFMT = 8,
	MAX_CFMT_A = 8,
	MAX_TIMEZONE = 255,
	MAX_HOLIDAY = 255,
	MAX_TZINT = 12,
	MAX_DST_TBLS = 20,
	MAX_DSTPAIRS = 20,
	MAX_MPG = 256,
	MAX_MPPERMPG = 128,
	MAX_SIODC_DATA = 84,
	MAX_ASSET_SIZE = 16,
	MAX_OWNERS = 8,	// must be power of 2.
	MAX_ASSET_ARGS = 16,
	MAX_ASSET_CLASS_PER_GROUP = 64,	
	MAX_BIO1 = 9,
	MAX_BIO2 = 512,
	MAX_BIO3 = 348,
	MAX_RLEDMODE = 3,
	MAX_RLEDID = 15,
	MAX_UCMND_NAME = 6,
	MAX_UCMND_ARGS_CONFIG = 4,
	MAX_UCMND_ARGS_LOG = 4
}


/// <summary>
/// Codes start at 101 and rise by one per member, so enScxWRU is 120; inserting or reordering a
/// member shifts every later code.
/// </summary>
public enum  enSioCommands
{
	enScWRU = 101,
	enScRTime,
	enScICvt,
	enScICfg,
	enScOCfg,
	enScRCfg,
	enScCFmt,
	enScOlCfg,
	enScOlRLed,
	enScSioHexLoad,
	enScLSrq,
	enScISrq,
    enScRTSrq,
    enScDC,
    enScOCtl,
    enScRLCtl,
    enScRBCtl,
    enScRdTxt,
    enScOctlArr,
    enScxWRU
}


/// <summary>
/// Codes run from 101 (enSrAck) to 114 (enSrXIdReport) by declaration order, so keep the order to
/// preserve the numbers.
/// </summary>
public enum enSioReplies
{
	enSrAck = 101,
	enSrNak,
	enSrNakLength,
	enSrNakCommand,
	enSrIdReport,
	enSrDiag,
	enSrLocalSr,
	enSrInputSr,
	enSrRTamperSr,
	enSrMR50Sr,
    enSrRDataBin,
    enSrRDataBcd,
    enSrRDataKey,
    enSrXIdReport
}



/// <summary>
/// Marshals as 4 bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct flds_freeform
{
	public short    nFieldType;
	public short    nFieldSize;
}



/// <summary>
/// Four shorts, 8 bytes marshaled.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct icvt_table
{
	public short	priority;
	public short   	status_code; 
	public short   	res_code_1;
	public short 	res_code_2;
}



/// <summary>
/// Implicit values run 0 to 3 in declared order.
/// </summary>
public enum prc_cmnd
{
	prcNOP = 0,
	prcCANCEL,
	prcSTART,
	prcRESUME
}


/// <summary>
/// Three shorts give a 6-byte layout with no trailing padding.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct sOutCmnd
{ 
   public short  nOutput ;
   public short  nOutCommand ;
   public short  nPulseTime;
} ;

[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct sioc_octl
{ 
   public short   nOutput ;
   public short	  nTmpCommand;
   public short	  nTmpOnTime;
   public short	  nTmpOffTime;
   public short   nTmpRepeat;
   public short	  nPrmCommand;
   public short	  nPrmOnTime;
   public short	  nPrmOffTime; 
} ;

[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct sioc_olrled
{ 
   public short nAction ;
   public short on_color ;
   public short off_color ;
   public short on_time ;
   public short off_time; 
   public short repeat_count; 
   public short beep_count; 
   
} ;

[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct sioc_rbctl
{ 
   public short    nReader;
   public short    nBeeps;
};

/// <summary>
/// Twelve shorts, 24 bytes: one reader field, then five temporary and five permanent settings in
/// matching order.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct sioc_rlctl
{ 
   public short nReader;
   public short nTmpCommand;
   public short nTmpOnColor;
   public short nTmpOffColor;
   public short nTmpOnTime;
   public short nTmpOffTime;
   public short nTmpRepeat;
   public short nPrmCommand;
   public short nPrmOnColor;
   public short nPrmOffColor;
   public short nPrmOnTime;
   public short nPrmOffTime;
} ;

[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct sioc_rtime
{ 
   public short    reply_delay;
} ;


/// <summary>
/// Values count up from 0 to tranSrcAcrDoor at 11; tranSrcAcrRex0 is set to 13, leaving 12 unused,
/// and the rest count on to tranSrcIPS at 22.
/// </summary>
public enum tranSrc
{
	tranSrcScpDiag  = 0,
    tranSrcScpCom,
    tranSrcScpLcl,
    tranSrcSioDiag,
    tranSrcSioCom,
    tranSrcSioTmpr,
    tranSrcSioPwr,
    tranSrcMP,
    tranSrcCP,
    tranSrcACR,
    tranSrcAcrTmpr,
    tranSrcAcrDoor,
    tranSrcAcrRex0 = 13,
    tranSrcAcrRex1,
    tranSrcTimeZone,
    tranSrcProcedure,
    tranSrcTrigger,
    tranSrcTrigVar,
    tranSrcMPG,
    tranSrcArea,
    tranSrcAcrTmprAlt,
    tranSrcIPS
}

/// <summary>
/// Explicit values leave gaps: 20 is unused, and 24 to 31 and 39 to 52 are skipped; tranTypeSioDiag
/// follows tranTypeAsci as 127.
/// </summary>
public enum tranType
{
	tranTypeSys  = 1,       // system trans: Power Up: power,RTC  , Power Faults power
    tranTypeSioComm,        // Comm Faults: sio
    tranTypeCardBin,
    tranTypeCardBcd,
    tranTypeCardFull,
    tranTypeCardID,
    tranTypeCoS,            // Change of state;  any one of different events, includes PIN Faults
    tranTypeREX,
    tranTypeCoSDoor,
    tranTypeProcedure,
    tranTypeUserCmnd,
    tranTypeActivate,
    tranTypeAcr,
    tranTypeMpg,
    tranTypeArea,
    tranTypeAsset,
    tranTypeBio1,
    tranTypeUserCmndX,
    tranTypeUseLimit,
    tranTypeDblCardFull = 21,
    tranTypeDblCardID,
    tranTypeMpgIps = 23,
    tranTypeAssetI64 = 32,
    tranTypeBio1I64,
    tranTypeI64CardFull = 37,
    tranTypeI64CardID,
    tranTypeI64CardFullIc32 = 53,
    tranTypeAsci = 126,
    tranTypeSioDiag
}

/// <summary>
/// Three shorts, 6 bytes marshaled.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack=4)]
public struct tz_int
{
    public short    i_days;
    public short    i_start;
    public short    i_end;
}
}
