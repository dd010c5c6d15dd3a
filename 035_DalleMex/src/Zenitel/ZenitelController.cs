/*
 * Zenitel controller type whose constructor keeps none of its arguments and whose overrides have
 * empty bodies.
 */
using System.Collections.Concurrent;
using UCommon.Base;

namespace DalleMex.Zenitel
{
    public class ZenitelController : UBaseController
    {
        public ZenitelController(uint controllerID, string ipAddress, int port) : base()
        {
        }

        internal void GetSystemDateTime()
        {
        }

        override public void Disconnect()
        {
        }

        override public void Connect()
        {
        }

        override public bool NeedsProcessQueue()
        {
            // Always false, so callers that check this see no pending queue work.
            return false;
        }

        override public void ProcessQueues()
        {
        }

        override protected void ProcessSingleCommand(UCommand cmd)
        {
        }

        override protected void SubcontrollerOnlineMessage(uint subcontroller)
        {
        }

        internal void ProcessSingleEvent(string s)
        {
        }
    }
}
