/*
 * Exposes to COM a method that returns a new random GUID in its standard hyphenated text form.
 */
using System.Runtime.InteropServices;

namespace IS2000Common.VB6
{
    [ComVisible(true)]
    [Guid("0D979A26-A3E2-47F6-BB65-BFBC8A5FA1B3")]
    [ClassInterface(ClassInterfaceType.None)]
    public class VBHelper : IVBHelper
    {
        public string GetGuid()
        {
            return System.Guid.NewGuid().ToString();
        }

    }
}
