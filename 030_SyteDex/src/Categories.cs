using System;
using System.Collections.Generic;

namespace SyteDex
{
    /// <summary>
    /// Empty categories and properties.
    /// </summary>
    static class Categories
    {
        /// <summary>
        /// Empty categories.
        /// </summary>
        public static IEnumerable<String> Empty = new String[] { };
    }

    /// <summary>
    /// Holds a shared empty set of access control properties, so callers can pass "no properties"
    /// without allocating a new array each time.
    /// </summary>
    static class Properties
    {
        /// <summary>
        /// Empty properties.
        /// </summary>
        public static IEnumerable<VideoOS.Platform.AccessControl.Plugin.ACProperty> Empty = new VideoOS.Platform.AccessControl.Plugin.ACProperty[] { };
    }
}
