using AxisInterface.AxisObjects;
using IS2000Common.Enums;
using System.Collections.Generic;
using System;

namespace AxisInterface
{
    /// <summary>
    /// This class represents a sigle Item in the schedule.
    /// One time Events will use StartTime and StopTime
    /// Days of the week are ignored
    /// Recurring Events will use Days of the week, StartTime and StopTime, and IsOneTime should be false
    /// One time events might have limits on the term they are scheduled.  if this is a case,  StopTime is ignored 
    /// </summary>
    public class AxisScheduleItem
    {
        public bool IsOneTime { get; set; }

        public bool Monday { get; set; }
        public bool Tuesday { get; set; }
        public bool Wedensday { get; set; }
        public bool Thursday { get; set; }
        public bool Friday { get; set; }
        public bool Saturday { get; set; }
        public bool Sunday { get; set; }
        public DateTime Start { get; set; }
        public DateTime Stop { get; set; }
        /// <summary>
        /// A new item is one-time, has no weekdays set, and has Start and Stop at DateTime.MinValue
        /// until the caller fills them in.
        /// </summary>
        public AxisScheduleItem()
        {
            this.IsOneTime = true;
            this.Monday = false;
            this.Tuesday = false; ;
            this.Wedensday = false;
            this.Thursday = false;
            this.Friday = false;
            this.Saturday = false;
            this.Sunday = false;
            this.Start = DateTime.MinValue;
            this.Stop = DateTime.MinValue;
        }

        /// <summary>
        /// Returns false for null or for any object that is not an AxisScheduleItem.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            // Equals compares only Start and Stop, so two items with different weekdays or a
            // different IsOneTime flag count as equal. GetHashCode is not overridden, so
            // hash-based collections will not group equal items together.
            if (!(obj is AxisScheduleItem sItem))
            {
                return false;
            }

            //when comparing two schedule items we will compare their start and stop times only.

            return sItem.Start == this.Start && sItem.Stop == this.Stop;
        }
    }

    /// <summary>
    /// This class represents a subtractive schedule (or holiday)
    /// It consists of a pool of independent schedule items that collectively are treated as one holiday
    /// example:  Memorial day weekend
    /// on Friday until weekend (one time)
    /// on monday until end of day (one time / one time item)
    /// </summary>
    public class AxisSubtractiveSchedule
    {
        public string HolidayName { get; set; }
        public uint ScheduleID { get; set; }
        public List<AxisScheduleItem> ScheduleItem { get; set; }
        public AxisSubtractiveSchedule()
        {
            this.HolidayName = string.Empty;
            // A holiday starts with an empty item list and ScheduleID 0, and all of its items
            // together count as one holiday.
            ScheduleItem = new List<AxisScheduleItem>();
            this.ScheduleID = 0;
        }

    }
    /// <summary>
    /// Holds one controller's name, its door setup, both doors, and the devices attached to it.
    /// </summary>
    public class AxisPanelSettings
    {
        #region NestedClasses

        /// <summary>
        /// The heartbeat interval is a ushort, so it can range from 0 to 65535.
        /// </summary>
        private ushort _doorHeartbeatInterval = 600;

        /// <summary>
        /// Gets or sets the door heartbeat interval.
        /// </summary>
        /// <value>The door heartbeat interval.</value>
        public ushort DoorHeartbeatInterval { get => _doorHeartbeatInterval; set => _doorHeartbeatInterval = value; }

        #endregion

        private AxisDoor _door1;
        private AxisDoor _door2;

        /// <summary>
        /// A panel defaults to the two-door setup, and the constructor always creates both Door1
        /// and Door2.
        /// </summary>
        private DoorSetup _doorSetup = DoorSetup.TwoDoor;

        public DoorSetup DoorSetupType { get => _doorSetup; set => _doorSetup = value; }

        private string _controllerName = string.Empty;

        public string ControllerName { get => _controllerName; set => _controllerName = value; }

        private string _controllerDescription = string.Empty;

        public string ControllerDescription { get => _controllerDescription; set => _controllerDescription = value; }

        //The EndOfPin is the designated character that, if detected by the reader, means that the PIN is now entered
        //so the Panel should process the event.  What the number '#' does is designate a way of ending the event
        //instead of manually waiting for the panel to time out on the PIN entry.
        private char _endOfPin = '#';

        public char EndOfPin { get => _endOfPin; set => _endOfPin = value; }

        /// <summary>
        /// Gets the door one settings.
        /// </summary>
        /// <value>The door1.</value>
        public AxisDoor Door1 => _door1;

        /// <summary>
        /// Gets the door two settings.
        /// </summary>
        /// <value>The door2.</value>
        public AxisDoor Door2 => _door2;

        /// <summary>
        /// Gets or sets the peripheral list.
        /// This list is provided to describe other things attached to this Axis controller.  It's here 
        /// for the Panel object to use.
        /// </summary>
        /// <value>The peripheral list.</value>
        public List<AxisNetworkPeripheral> PeripheralList { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="AxisPanelSettings"/> class.
        /// </summary>
        public AxisPanelSettings()
        {
            // Door1 and Door2 have no setters, so callers change the door objects they return
            // rather than replacing them.
            _door1 = new AxisDoor();
            _door1.Name = "Door 1";
            _door2 = new AxisDoor();
            _door2.Name = "Door 2";
            // The peripheral list starts empty rather than null, so callers can add to it without
            // a null check.
            this.PeripheralList = new List<AxisNetworkPeripheral>();
        }
    }

    /// <summary>
    /// A trigger is either an input trigger, using IOPort and InputStateHigh, or an event trigger,
    /// using StartEvent and Conditions. The named macro then acts with the values in Parameters.
    /// </summary>
    public class AxisTriggerAndMacro
    {
        /// <summary>
        /// This dictionary stores all the parameters for a specific macro
        /// for example, beep patterns, relay out ports, relay out scheduled actions
        /// etc.
        /// </summary>
        public Dictionary<string, string> Parameters;

        public bool IsInputTrigger { get; set; }

        public bool InputStateHigh { get; set; }

        public bool OutputStateHigh { get; set; }


        public MacroType Macro { get; set; }

        public string EventCodeTrigger { get; set; }

        public string EventCodeRestore { get; set; }

        public string MacroAction { get; set; }

        public ushort Door { get; set; }

        public uint IOPort { get; set; }

        public uint OutputPort { get; set; }

        public int ScheduleID { get; set; }

        public ISReaderMode ReaderMode { get; set; }

        public AxisFilterEvent StartEvent { get; set; }
        public List<AxisFilterEvent> Conditions { get; set; }
        public string ActionName { get; set; }

        public AxisTriggerAndMacro()
        {
            // Conditions and Parameters start empty rather than null, so callers can add to them
            // without a null check.
            this.Conditions = new List<AxisFilterEvent>();
            this.Parameters = new Dictionary<string, string>();
            this.ActionName = string.Empty;
            // -1 marks a trigger with no schedule, because valid ScheduleID values are never
            // negative here.
            this.ScheduleID = -1;
            this.EventCodeTrigger = string.Empty;
            this.EventCodeRestore = string.Empty;
            this.MacroAction = string.Empty;
            this.OutputStateHigh = false;
        }
    }

    public class AxisFilterEvent
    {
        /// <summary>
        /// Text portion of the event that describes what the event is going to be
        /// </summary>
        public string TopicExpression = string.Empty;
        /// <summary>
        /// The message attached to the event   for example;  IO/channel=1  means that the event is concerned with input channel 1
        /// getting activated
        /// </summary>
        public string MessageContent = string.Empty;

        public AxisFilterEvent()
        {

        }
    }
}
