using System;

namespace UCommon.Base
{
    // This object is designed to hold a generic key/value pair for any type of array
    // of data. This will be used as a simple key-value dictionary type of object.
    // These properties will be combined to form a complex object that can i.e. represent
    // a video recording archive event.
    public class UProperty
    {
        /// <summary>
        /// No default, so BlobValue is null until set, while Key and StringValue start empty.
        /// </summary>
        public byte[] BlobValue { get; set; }

        /// <summary>
        /// Nothing here checks that a key is unique; a set of properties may hold duplicate keys.
        /// </summary>
        public String Key { get; set; } = String.Empty;
        public String StringValue { get; set; } = String.Empty;
        public UProperty()
        {
        }
    }
}
