/*
 * Carries a newly accepted MilestoneSocket to NewConnection event handlers.
 */
using System;
namespace DalleMex.Milestone
{
    public class ISNewSocketEventArgs : EventArgs
    {
        public MilestoneSocket socket;
        public ISNewSocketEventArgs()
        {
        }
    }
}
