/*
 * Delegate signatures for socket notices: new-socket events carrying ISNewSocketEventArgs, plus
 * sender-only data-available, connected and disconnected events.
 */
using System.Net.Sockets;
using IS2000Common;

namespace IS2000Common.Network
{
    public delegate void ISNewSocketEventHandler(object sender, ISNewSocketEventArgs e);
    public delegate void ISSocketDataAvailableEventHandler(object sender);
    public delegate void DisconnectedEventHandler(object sender);
    public delegate void ConnectedEventHandler(object sender);
}
