namespace HazMat.Utils.Helpers
{
    /// <summary>
    /// Platform code reports the network state through this interface.
    /// </summary>
    public interface IConnection
    {
        bool IsConnected();
        ConnectionTypes ActiveConnectionType();
    }

    public enum ConnectionTypes
    {
        Bluetooth,   // The Bluetooth protocol.
        Dummy,       // Not used in managed code.
        Ethernet,    // An IEEE 802.3 (Ethernet) network.
        Cellular,    // This is a mobile phone at this platform.
        Vpn,         // Virtual Private Network interface.
        Wifi,        // IEEE 802.11 wireless network.
        Wimax,       // Worldwide Interoperability for Microwave Accesss (WiMax).
        Other,       // Network adapter that could not be mapped to one of the values listed above.
        /// <summary>
        /// None means there is no active connection, unlike Other, which is a connection that
        /// cannot be mapped.
        /// </summary>
        None,
    }

}
