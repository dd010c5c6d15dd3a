/*
 * Handler signatures for new-socket, data-available, connected and disconnected events; only the
 * first carries event arguments.
 */
namespace DalleMex.Milestone
{
    public delegate void ISNewSocketEventHandler(object sender, ISNewSocketEventArgs e);
    public delegate void ISSocketDataAvailableEventHandler(object sender);
    public delegate void DisconnectedEventHandler(object sender);
    public delegate void ConnectedEventHandler(object sender);
}
