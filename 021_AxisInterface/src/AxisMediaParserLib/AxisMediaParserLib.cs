/*
 * Declares the delegate types for two media parser event callbacks: one takes an error code, the
 * other takes a metadata sample with its start and stop times.
 */
namespace AxisMediaParserLib {
    using System.Runtime.InteropServices;


    /// <summary>
    /// TypeIdentifier gives the delegate a type-library GUID and name so that embedded interop
    /// types match across assemblies.
    /// </summary>
    [TypeIdentifier("951be58f-1ef5-4ecf-9556-4a350eade8a8", "AxisMediaParserLib.IAxisMediaParserEvents_OnErrorEventHandler")]
    public delegate void IAxisMediaParserEvents_OnErrorEventHandler([In] int ErrorCode);

    /// <summary>
    /// The metadata text arrives as a COM BSTR.
    /// </summary>
    [TypeIdentifier("951be58f-1ef5-4ecf-9556-4a350eade8a8", "AxisMediaParserLib.IAxisMediaParserEvents_OnMetaDataSampleEventHandler")]
    public delegate void IAxisMediaParserEvents_OnMetaDataSampleEventHandler([In] int CookieID, [In] int SampleType, [In] int SampleFlags, [In] ulong StartTime, [In] ulong StopTime, [In, MarshalAs(UnmanagedType.BStr)] string MetaData);
}
