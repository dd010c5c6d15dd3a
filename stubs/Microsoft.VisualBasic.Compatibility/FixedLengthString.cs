// Stand-in for the VB6 compatibility library's VB6.FixedLengthString (Mono has no Microsoft.VisualBasic.Compatibility):
// a string of a fixed number of characters; a shorter value is padded with spaces, a longer one cut.
namespace Microsoft.VisualBasic.Compatibility.VB6
{
    public class FixedLengthString
    {
        readonly int length;
        string value;

        public FixedLengthString(int MaxChars)
        {
            length = MaxChars;
            value = new string(' ', MaxChars);
        }

        public string Value
        {
            get { return value; }
            set { this.value = (value ?? "").Length >= length ? (value ?? "").Substring(0, length) : (value ?? "").PadRight(length); }
        }
    }
}
