namespace AxisInterface.AxisObjects {
    /// <summary>
    /// Enum AxisProductType
    /// </summary>
    public enum AxisProductType {
        /// <summary>
        /// The a1001
        /// </summary>
        A1001,
        
        /// <summary>
        /// The a9188
        /// </summary>
        A9188,
        
        /// <summary>
        /// The a8004
        /// </summary>
        A8004,
    }
}
