/*
 * Plain data holder for an identifier, name, controller ID, address, item count and time zone,
 * with no behaviour of its own.
 */
using System;
using System.Collections.Concurrent;
using System.Data.Common;
using System.ServiceModel;
using UCommon;
using UCommon.Base;
using UCommon.Enum;

namespace DalleMex.Torus
{
    internal class TorusCabinet
    {
        #region Fields
        internal string TorusId { get; set; } = string.Empty;
        internal string Name { get; set; } = string.Empty;
        /// <summary>
        /// ControllerId and ItemCount start at -1 until something assigns them.
        /// </summary>
        internal int ControllerId { get; set; } = -1;

        internal string Address { get; set; } = "";

        internal int ItemCount { get; set; } = -1;

        #endregion
        internal TorusCabinet()
        {

        }
        internal TimeZoneInfo TimeZone { get; set; }
    }
}
