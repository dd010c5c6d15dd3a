/*
 * Builds a badge from the JSON file named on the command line through BadgeMaker, then deletes
 * that JSON file whether or not the build succeeded.
 */
using System;

namespace BadgePreview
{
    class Program
    {
        static void Main(string[] args)
        {
            string jsonPath = null;
            try
            {
                GemBox.Document.ComponentInfo.SetLicense("YOUR-GEMBOX-DOCUMENT-LICENSE-KEY");
                jsonPath = args[0];
                bool delTempFile = false;
                // Any second argument other than "0" enables temp-file deletion; without one it
                // stays off.
                if (args.Length > 1 && !args[1].Equals("0"))
                {
                    delTempFile = true;
                }

                BadgeMaker badgeMaker = new BadgeMaker(jsonPath);
                badgeMaker.CreateBadge(delTempFile);

            } catch(Exception e)
            {
                Console.WriteLine(e.StackTrace);
                return;
            }
            finally
            {
                // Runs even after the catch returns; with no arguments, jsonPath stays null, so
                // nothing is deleted.
                if(!string.IsNullOrEmpty(jsonPath) && System.IO.File.Exists(jsonPath)){

                    try {
                        System.IO.File.Delete(jsonPath);
                    }catch(Exception)
                    {
                        Console.WriteLine("could not delete file....");
                    }
                }
            }
            
        }
    }
}
