/*
 * Carries one device event: where it came from (controller, sub-controller, device and source
 * kind), when it happened, its codes and credential fields, and a string dictionary for anything
 * else. The copy constructor gives a copy whose dictionary is separate from the original's, so one
 * can be changed without the other. ToString shows a compact address such as "1.2.D5" followed by
 * the key fields. UDevEventArgs adds a list of developer messages.
 */
using System;
using UCommon.Miscellaneous;
using System.Collections.Generic;

namespace UCommon
{
    public class UEventArgs : EventArgs
    {
        public UInt32 ControllerID { get; set; }

        public UInt32 SubControllerID { get; set; }

        public UInt32 DeviceID { get; set; }

        /// <summary>
        /// Defaults to local construction time; UnixTimeMillis is a separate value, is not derived
        /// from this and defaults to 0.
        /// </summary>
        public DateTime EventTime { get; set; } = DateTime.Now;

        public Int64 UnixTimeMillis { get; set; }

        public String DeviceUnid { get; set; }

        /// <summary>
        /// Every string field starts empty rather than null, since the copy constructor's
        /// String.Copy throws ArgumentNullException on null; setting one of them to null makes
        /// copying throw.
        /// </summary>
        public string EventID { get; set; } = String.Empty;
        public string EventCode { get; set; } = string.Empty;
        public string Data1 { get; set; } = string.Empty;
        public string Data2 { get; set; } = string.Empty;
        public string IPAddress { get; set; } = string.Empty;
        public string CredentialID { get; set; } = string.Empty;
        public string FacilityCode { get; set; } = string.Empty;
        public string CardNumber { get; set; } = string.Empty;
        public string PersonnelID { get; set; } = string.Empty;
        public EventSource Source { get; set; } = EventSource.Reader;
        public Dictionary<string, string> ExtraData { get; set; } = new Dictionary<string, string>();
        /// <summary>
        /// The name some drivers give ExtraData: the same dictionary.
        /// </summary>
        public Dictionary<string, string> Parameters { get => ExtraData; set => ExtraData = value; }

        /// <summary>
        /// Performs this class deep copy. Use this to perform true copy rather than new reference
        /// </summary>
        public UEventArgs(UEventArgs copyFrom)
        {
            this.ControllerID = copyFrom.ControllerID;
            this.SubControllerID = copyFrom.SubControllerID;
            this.DeviceID = copyFrom.DeviceID;
            this.EventTime = copyFrom.EventTime;
            this.UnixTimeMillis = copyFrom.UnixTimeMillis;
            // DeviceUnid has no default and may be null, so it is the only string field checked
            // before copying.
            this.DeviceUnid = copyFrom.DeviceUnid == null ? null : String.Copy(copyFrom.DeviceUnid);

            this.EventID = String.Copy(copyFrom.EventID);
            this.EventCode = String.Copy(copyFrom.EventCode);
            this.Data1 = String.Copy(copyFrom.Data1);
            this.Data2 = String.Copy(copyFrom.Data2);
            this.IPAddress = String.Copy(copyFrom.IPAddress);
            this.CredentialID = String.Copy(copyFrom.CredentialID);
            this.FacilityCode = String.Copy(copyFrom.FacilityCode);
            this.CardNumber = String.Copy(copyFrom.CardNumber);
            this.PersonnelID = String.Copy(copyFrom.PersonnelID);
            this.Source = copyFrom.Source;
            // The new dictionary keeps the source's comparer, so key matching stays the same; a
            // null dictionary stays null.
            this.ExtraData = copyFrom.ExtraData == null ? null : new Dictionary<string, string>(copyFrom.ExtraData, copyFrom.ExtraData.Comparer);
        }

        public UEventArgs()
        { 
        }

        public override string ToString()
        {
            string sourceLetter = string.Empty;

            switch(Source)
            {
                // Sources outside these four cases leave the letter empty, giving "1.2.5" instead
                // of "1.2.R5".
                case (EventSource.Reader):
                    sourceLetter = "R";
                    break;
                case (EventSource.Monitor):
                    sourceLetter = "I";
                    break;
                case (EventSource.Control):
                    sourceLetter = "O";
                    break;
                case (EventSource.Door):
                    sourceLetter = "D";
                    break;
            }

            // Example: ControllerID 1, SubControllerID 2, Source Door and DeviceID 5 give
            // "1.2.D5".
            string devAddr = string.Format("{0}.{1}.{2}{3}", ControllerID, SubControllerID, sourceLetter,DeviceID);

            return string.Format("Address:{0} - ControllerID : [{1}]; Sub Controller : [{2}]; DeviceID : [{3}]; EventCode : [{4}]; Time : [{5}]",
                devAddr, ControllerID, SubControllerID, DeviceID, EventCode, EventTime);
        }
    }

    public class UDevEventArgs : UEventArgs
    {
        public void AddDevMessage(string m)
        {
            DevMessage.Add(m);
        }

        /// <summary>
        /// AddDevMessage appends to this list, so setting it to null makes AddDevMessage throw.
        /// </summary>
        public List<string> DevMessage { get; set; } = new List<string>();
    }
}
