namespace AxisInterface.AxisObjects
{
    /// <summary>
    /// Encapsulates a peripheral device connected to an Axis controller.
    /// </summary>
    public class AxisNetworkPeripheral
    {
        public AxisProductType ProductType { get; set; }

        /// <summary>
        /// Gets/Sets the nice / friendly name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets/Sets the mac address of the peripheral.
        /// </summary>
        public string MACAddress { get; set; }

        /// <summary>
        /// Gets/Sets the ip address of the peripheral.
        /// </summary>
        public string ipAddress { get; set; }

        /// <summary>
        /// Gets/Sets the port number.
        /// </summary>
        public int Port { get; set; }

        /// <summary>
        /// Gets/Sets the user name to authenticate with the peripheral.
        /// </summary>
        public string UserName { get; set; }

        /// <summary>
        /// Gets/Sets the password to authenticate with the peripheral.
        /// </summary>
        public string Password { get; set; }

        /// <summary>
        /// Gets/Sets the SubController Address.
        /// </summary>
        public string SubControllerAddress { get; set; }


        /// <summary>
        /// Default constructor
        /// </summary>
        public AxisNetworkPeripheral()
        {
            Name = string.Empty;
            MACAddress = string.Empty;
            ipAddress = string.Empty;
            Port = 80;
            UserName = string.Empty;
            Password = string.Empty;
            SubControllerAddress = string.Empty;
        }
    }
}
