using System;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Windows;
using VideoOS.Platform;

namespace SyteDex
{
    /// <summary>
    /// Assembly information.
    /// </summary>
    internal abstract class AssemblyInfo
    {
        internal const string Major = "1";
        internal const string Minor = "2";
        internal const string Build = "0";
        internal const string Revision = "0";
        internal const string BuildDate = "";
        internal const string Version = Major + "." + Minor + "." + Build + "." + Revision; // do not edit!
        internal const string FileVersion = Major + "." + Minor + "." + Build + "." + Revision; // do not edit!
        internal const string AssemblyVersion = "1.0.0.0"; // do not edit

        internal const string CompanyName = "Jalbelix Corporation";

        internal const string Copyright = "© Jalbelix Corporation. All rights reserved";
        internal const string Trademark = "";

        internal const string ProductName = "DraroNex MilestoneACM";
        internal const string ProductNameShort = "SyteDex";

        internal const string Description = "Jalbelix Corporation integration";
        internal const string Configuration = "Release";
        internal const string FullDescription = Description; // do not edit!
    }
}
