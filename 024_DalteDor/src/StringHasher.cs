internal sealed class StringHasher
{
    // Generate a Hash for the given string...
        internal static uint ComputeStringHash(string s)
        {
            // get hash code
            uint hash = 0;
            if (s != null)
            {
                // This is the 32-bit FNV offset basis. A null string returns 0, and an empty
                // string returns this basis.
                hash = 0x811c9dc5;

                // this is the FNV-1a hash
                for (int i = 0; i < s.Length; i++)
                {
                    // The multiply overflows and wraps modulo 2^32 in the default unchecked
                    // context. It would throw if compiled as checked.
                    hash = (s[i] ^ hash) * 16777619;
                }
            }
            // return
            return hash;
        }
}
