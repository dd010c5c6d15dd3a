/*
 * Holds a person's ID, names, photo and credential strings, and formats them into one
 * pipe-delimited RR020 record.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ISMilestone.Objects
{
    internal class Personnel
    {
        internal string ID { get; set; }
        internal string FirstName { get; set; }
        internal string LastName { get; set; }
        internal string Photo { get; set; }
        internal string PhotoFilename { get; set; }
        internal List<string> Credentials { get; set; }

        internal Personnel()
        {
            // Setting every field except PhotoFilename keeps GetFormattedPersonnel from meeting a
            // null. PhotoFilename is left null.
            ID = string.Empty;
            FirstName = string.Empty;
            LastName = string.Empty;
            Photo = string.Empty;            
            Credentials = new List<string>();
        }

        internal string GetFormattedPersonnel()
        {
            StringBuilder CredStr = new StringBuilder();
            foreach (string cred in Credentials)
            {
                CredStr.Append(cred + "|");
            }
            // The fields are timestamp with milliseconds, first name, last name, photo, ID, then
            // each credential followed by a pipe. With credentials "c1" and "c2" the record ends
            // "|ID|c1|c2|". With none it ends "|ID|".
            return string.Format("RR020|{0}|{1}|{2}|{3}|{4}|{5}",
                 DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"),
                 FirstName,
                 LastName,
                 Photo,
                 ID,
                 CredStr.ToString());
        }
    }
}
