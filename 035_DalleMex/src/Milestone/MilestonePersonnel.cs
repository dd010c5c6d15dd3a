/*
 * Holds one person's ID, names, photo data and credential list, and turns them into a single
 * pipe-separated record. GetFormattedPersonnel stamps it with the current local time and appends
 * each credential followed by a pipe. PhotoFilename is not part of that record.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace DalleMex.Milestone
{
    internal class MilestonePersonnel
    {
        internal string ID { get; set; }
        internal string FirstName { get; set; }
        internal string LastName { get; set; }
        internal string Photo { get; set; }
        internal string PhotoFilename { get; set; }
        internal List<string> Credentials { get; set; }

        internal MilestonePersonnel()
        {
            ID = string.Empty;
            FirstName = string.Empty;
            LastName = string.Empty;
            Photo = string.Empty;
            Credentials = new List<string>();
        }

        /// <summary>
        /// Builds the fixed tag, the time, FirstName, LastName, Photo and ID, then the credentials.
        /// Example: ID "7", names "F" and "L", no photo and credentials ["A1","B2"] give
        /// "RR020|&lt;time&gt;|F|L||7|A1|B2|". With no credentials the record ends in "7|". The
        /// "MMM" month name follows the current culture, and milliseconds follow the seconds after
        /// a colon.
        /// </summary>
        internal string GetFormattedPersonnel()
        {
            var sbCreds = new StringBuilder();
            foreach (var cred in Credentials)
            {
                sbCreds.Append($"{cred}|");
            }
            return $"RR020|{DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff")}|{FirstName}|{LastName}|{Photo}|{ID}|{sbCreds}";
        }
    }
}
