/*
 * Extends the shared card format with a primary flag and a sentinel flag that starts as true.
 */
namespace ISAssaAbloy
{
    class AssaDecodeFormat : IS2000Common.ISCardFormat
    {
        public bool IsPrimary { get; set; }
        public bool HasSentinel { get; set; } = true;
    }
}
