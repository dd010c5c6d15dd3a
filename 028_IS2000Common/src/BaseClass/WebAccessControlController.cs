/*
 * Abstract base for access-control controllers reached through WebController. It declares the
 * user, schedule, holiday, reader-mode, audit-trail and card-format operations that each derived
 * controller implements. Its two protected polling methods use reflection to forward to private
 * methods of the same name declared on the concrete controller class.
 */
using IS2000Common.Enums;
using System.Collections.Generic;

namespace IS2000Common.BaseClass
{
    public abstract class WebAccessControlController : WebController
    {
        protected abstract void RebootController();
        protected abstract void AddOrModifyUser(List<ISUser> user);
        protected abstract void RemoveUser(ISUser user);
        protected abstract void AddOrModifyTimeschedule(List<ISTimeSchedule> timeSchedules);
        protected abstract void DeleteTimeSchedule(ushort pointID, List<ISTimeSchedule> timeSchedules);
        protected abstract void AddOrModifyHoliday(List<ISHoliday> holidays);
        protected abstract void RemoveHoliday(List<ISHoliday> holidays);
        protected abstract void ChangeReaderMode(ushort pointID, ISReaderMode mode);
        protected abstract void GetAuditTrail(System.DateTime rowToStart);
        protected abstract void ModifyCardFormat(List<ISCardFormat> format);
        public abstract bool NeedsProcessQueue();

        /// <summary>
        /// (Re)starts the controller's realtime event stream: runs the StartRealtimePolling that
        /// the controller class itself declares (privately), as a controller's reconnect calls
        /// base.StartRealtimePolling().
        /// </summary>
        protected void StartRealtimePolling()
        {
            InvokeOwn("StartRealtimePolling");
        }

        /// <summary>
        /// Stops the controller's realtime event stream through its own StopRealtimePolling.
        /// </summary>
        protected void StopRealtimePolling()
        {
            InvokeOwn("StopRealtimePolling");
        }

        /// <summary>
        /// Walks from the runtime type up through its base classes and stops before this class. On
        /// the first type that declares a private, parameterless instance method with the given
        /// name, it invokes that method and returns. If no such method exists, nothing happens.
        /// Exceptions thrown by the target arrive wrapped in TargetInvocationException.
        /// </summary>
        private void InvokeOwn(string name)
        {
            for (System.Type t = GetType(); t != typeof(WebAccessControlController); t = t.BaseType)
            {
                var m = t.GetMethod(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.DeclaredOnly, null, System.Type.EmptyTypes, null);
                // DeclaredOnly with NonPublic also matches protected or internal methods.
                // IsPrivate skips those, so the search moves on to the base type rather than
                // calling them.
                if (m != null && m.IsPrivate)
                {
                    m.Invoke(this, null);
                    return;
                }
            }
        }
    }
}
