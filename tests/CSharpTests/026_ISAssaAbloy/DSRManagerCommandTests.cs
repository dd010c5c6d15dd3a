using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using IS2000Common;
using ISAssaAbloy;
using Xunit;

namespace CSharpTests.AssaAbloy026
{
    /// <summary>
    /// The manager's schedule removal, holiday removal and audit trail reach a DSR8 controller (started as the README
    /// example does) and, through it, the door service router stand-in.
    /// </summary>
    public class DSRManagerCommandTests
    {
        const uint Id = 2602;
        const string Door = "lock-026-2";
        static readonly object started = new object();
        static DoorServiceRouter.Router router;
        static readonly List<string> events = new List<string>();
        static DSRManager Manager { get { return DSRManager.Instance; } }

        public DSRManagerCommandTests()
        {
            lock (started)
            {
                if (router != null) return;
                router = new DoorServiceRouter.Router(18027, Door);
                router.Start();
                Manager.CallbackPort = 19027;
                Manager.CallbackUrl = "127.0.0.1";
                Manager.EventAvailable += (s, e) => { if (e.message.ControllerID == Id) lock (events) events.AddRange(e.message.results.Values); };
                Manager.Start();
                Assert.True(Manager.AddController("127.0.0.1", 18027, Id));
                Wait(() => router.CallbackAddress != null && router.WaitFor("listAllAccessPoints", 0) != null);
            }
        }

        static void Wait(Func<bool> done, int seconds = 20)
        {
            for (var t = DateTime.Now.AddSeconds(seconds); DateTime.Now < t && !done();) Thread.Sleep(100);
            Assert.True(done());
        }

        [Fact]
        public void RemovedScheduleAndHolidayLeaveTheRouter()
        {
            var schedule = new ISTimeSchedule() { ScheduleID = 7, Interval1 = new ISTimeInterval() { StartTime = 800, StopTime = 1700, Monday = true } };
            Manager.AddOrModifyTimeschedule(Id, 0, new List<ISTimeSchedule>() { schedule });
            Wait(() => router.Entities("Schedule").Any(s => (string)s.Element("id") == "00000000-0000-0006-0000-000000000007"));
            Manager.RemoveTimeSchedule(Id, 0, new List<ISTimeSchedule>() { schedule });
            Wait(() => !router.Entities("Schedule").Any(s => (string)s.Element("id") == "00000000-0000-0006-0000-000000000007"));

            // A holiday of group 1 becomes a day exception; removing the holiday removes the day exception of its date.
            var holiday = new ISHoliday() { HolidayGroup1 = true, Name = "Closed", StartDate = new DateTime(2027, 7, 4), StopDate = new DateTime(2027, 7, 4) };
            Manager.AddOrModifyHoliday(Id, 1, new List<ISHoliday>() { holiday });
            Wait(() => router.Entities("DayException").Count == 1);
            Manager.RemoveHoliday(Id, 0, new List<ISHoliday>() { holiday });
            Wait(() => router.Entities("DayException").Count == 0);
        }

        [Fact]
        public void AuditTrailReadsTheRoutersLogsAgain()
        {
            router.PostCallback("newEvent", DoorServiceRouter.Router.LogEntry(Door, "DOOR_FORCED", DateTime.Now));
            Func<int> forced = () => { lock (events) return events.Count(e => e.StartsWith("IO009|")); };
            Wait(() => forced() == 1);
            // The audit trail asks the router for the lock's logs from the last event on: the event comes again.
            Manager.GetAuditTrail(Id, 0);
            Wait(() => forced() == 2);
            Assert.NotNull(router.WaitFor("getLogsByDate", 0));
        }
    }
}
