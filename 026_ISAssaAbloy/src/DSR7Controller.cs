namespace ISAssaAbloy
{
    /// <summary>
    /// A door service router of version 7: the same AccessControl and Management operations as version 8, reached
    /// over plain HTTP only.
    /// </summary>
    public class DSR7Controller : DSR8Controller
    {
        public DSR7Controller(uint controllerID, string ipAddress, int port, int callbackPort, bool wsSecurity, string callbackUrl)
            : base(controllerID, ipAddress, port, callbackPort, false, wsSecurity, callbackUrl)
        {
        }
    }
}
