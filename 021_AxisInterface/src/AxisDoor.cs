namespace AxisInterface
{
     /// <summary>
     /// Holds a door's settings as plain values. Timings are in tenths of a second unless noted,
     /// and no setter checks ranges or the relations between values.
     /// </summary>
     public  class AxisDoor
   {
       private string _name;
       private string _description;
       /// <summary>
       /// 30 tenths is 3 seconds.
       /// </summary>
       private ushort _doorHeldOpenTime = 30;  // deciseconds
       private ushort _extendedDoorHeldOpenTime = 30;  // deciseconds 
       /// <summary>
       /// 7 tenths is 0.7 seconds.
       /// </summary>
       private ushort _accessGrantedTime = 7;  // deciseconds
       private ushort _extendedAccessGrantedTime = 7;  //deciseconds
       private ushort _preAlarmTime = 10;  // deciseconds
       private ushort _areaTo = 0;
       private ushort _areaFrom = 0;
       private ushort _minPinSize = 4;
       private ushort _maxPinSize = 15;
       /// <summary>
       /// This one is whole seconds, not tenths.
       /// </summary>
       private ushort _pinTimeout = 10;  // seconds
       private char _endOfPINChar = '#';
       private ushort _boltInTime = 0;  // deciseconds
       private ushort _boltOutTime = 0;  // deciseconds
       private bool _gndWhenLocked = true;
       private bool _gndWhenDoorMonitorClosed = true;
       private REXType _firstRex = REXType.SingleREX;      // REX-Ignored, SingleREX, First, UnlockWhenPushed
       private REXType _secondRex = REXType.NoREX;     // REX-Ignored, SingleREX, First, UnlockWhenPushed
       /// <summary>
       /// 0 is the default; the meaning of zero is decided by whoever reads this value.
       /// </summary>
       private ushort _antiPassbackTime = 0; //deciseconds
       private ActiveLevel _LED; //iris codes 1 = high, 0 = low or previously 27-28
       private ActiveLevel _beeper; //iris codes 1 = high, 0 = low or previously 29-30
       private ActiveLevel _tamper; //iris codes 1 = high, 0 = low or previously 31-32
       private ActiveLevel _REX; // iris codes 1 = high, 0 = low or previously 33-34
       /// <summary>
       /// Defaults to false, which means lock when the door is closed.
       /// </summary>
       private bool _lockWhenDoorOpens;  // true = lock when door is opened, false = lock when door is closed
       /// <summary>
       /// When true, the relay goes open while the door is locked.
       /// </summary>
       private bool _relayOpenWhenLocked = true; //true = relay goes to open when the door is locked, false  = relay goes to close when door is locked
       private bool _silentREX = false;
       private ReaderType _readerType1;
       private ReaderType _readerType2;
       /// <summary>
       /// This defaults to false.
       /// </summary>
       private bool _useRelay = false; //for doormonitor strike this is true when it is used as a strike sometimes false otherwise
       private IS2000Common.Enums.AntiPassbackType _antiPassbackMode;

       public REXType FirstREX
       {
           get { return _firstRex; }
           set { _firstRex = value; }
       }

        public REXType SecondREX
        {
            get { return _secondRex; }
            set { _secondRex = value; }
        }

        public bool UseRelay
        {
               get { return _useRelay; }
               set { _useRelay = value; }
        }

       public bool RelayOpenWhenLocked
       {
           get { return _relayOpenWhenLocked; }
           set { _relayOpenWhenLocked = value; }
       }

       /// <summary>
       /// If true, the door is a ground-when-locked door (when locked a wire to ground is closed)
       /// </summary>
        public bool GroundWhenLocked
       {
            get { return _gndWhenLocked; }
            set { _gndWhenLocked = value; }
       }

       /// <summary>
        /// If true, the door is a lock-while-door-is-opened type (close door with pin takes 
        /// effect immediately after the door is opened.
        /// Otherwise the door is a short-until-closed type.  The pin to close the door is active
        /// until the door is closed and or the lock time expires (unless extended lock on valid
        /// pin entry is in effect-which makes the pin time extend instead of expiring.
        /// </summary>
       public bool LockWhenDoorOpens
       {
           get { return _lockWhenDoorOpens; }
           set { _lockWhenDoorOpens = value; }
       }

       /// <summary>
       /// If true the door is a ground-when-door-is-closed type door (When the door is closed
       /// a wire to ground is closed) if open circuit when the door is closed it is assumed that the
       /// wire is broken or has been cut.
       /// </summary>
       public bool GroundWhenDoorIsClosed
       {
           get { return _gndWhenDoorMonitorClosed; }
           set { _gndWhenDoorMonitorClosed = value; }
       }

       /// <summary>
       /// if false, rex is active (the default) otherwise the rex will not have any affect
       /// on the door when the button is pressed.
       /// </summary>
       public bool SilentREX
       {
           get { return _silentREX; }
           set { _silentREX = value; }
       }

       /// <summary>
       /// User defined name of door.
       /// </summary>
       public string Name
		{
			get{ return(_name); }
			set{ _name = value; }
		}

		/// <summary>
        /// User defined secondary name for door.
		/// </summary>
		public string Description
		{
			get{ return(_description); }
			set{ _description = value; }
		}

		/// <summary>
		/// The amount of time the door remains in a granted state (relay open)
		/// when monitor, area, relay or forced open.  The door will be alarmed
		/// if this time expires and the door has not closed.
		/// </summary>
        public ushort DoorHeldOpenTime
		{
            get { return (_doorHeldOpenTime); }
			set { _doorHeldOpenTime = value; }
		}

        /// <summary>
        /// The amount of time the door remains in a granted state (relay open)
        /// when monitor, area, relay or forced open.  The door will be alarmed
        /// if this time expires and the door has not closed.
        /// </summary>
        public ushort ExtendedDoorHeldOpenTime
        {
            get { return (_extendedDoorHeldOpenTime); }
            set { _extendedDoorHeldOpenTime = value; }
        }

        /// <summary>
		/// Determines how long the door will be unlocked after the user gains access.
        /// In seconds/10 (deciseconds)
		/// </summary>
        public ushort AccessGrantedTime
		{
            get { return (_accessGrantedTime); }
			set { _accessGrantedTime = value; }
		}

        /// <summary>
        /// This field will determine how long the door can remain locked after the relay gets turned on (usually when a code is accepted)
        ///     or when the door is closed (depending on how the door is configured)
        /// </summary>
        public ushort ExtendedAccessGrantedTime
        {
            get { return (_extendedAccessGrantedTime); }
            set { _extendedAccessGrantedTime = value; }
        }

		/// <summary>
		/// Warning beeps of correct length, pattern and frequency will sound during this number of tenths of a second just
        /// before the door is scheduled to alarm when held too long
		/// </summary>
		public ushort PreAlarmTime
		{
			// Keeps the pre-alarm shorter than the held-open time. For example, with the defaults
			// 10 and 30 it returns 10, and with 50 and 30 it returns 29. If the held-open time is
			// 0, the ushort cast wraps 0 - 1 to 65535. The stored value is left unchanged, so
			// raising DoorHeldOpenTime later brings back the value that was set.
			get{ return (ushort)(_preAlarmTime < _doorHeldOpenTime ? _preAlarmTime : _doorHeldOpenTime - 1); }
			set{ _preAlarmTime = value; }
		}

        public ushort AreaTo
        {
            get { return (_areaTo); }
            set
            {
                _areaTo = value;
            }
        }

        public ushort AreaFrom
        {
            get { return (_areaFrom); }
            set
            {
                _areaFrom = value;
            }
        }

		/// <summary>
        /// The minimum number of nibbles (digits of hex code) expected to be
        /// contained in a credential.
		/// </summary>
		public ushort MinPINSize  
		{
			get{ return(_minPinSize); }
			set{ _minPinSize = value; }
		}

		/// <summary>
		/// The maximum number of nibbles (digits of hex code) expected to be
        /// contained in a credential.
		/// </summary>
		public ushort MaxPINSize
		{
			get{ return(_maxPinSize); }
			set{ _maxPinSize = value; }
		}

		/// <summary>
		/// The maximum number of seconds allowed between key presses when the
		/// user is entering a multi-key PIN code.
		/// </summary>
		public ushort PINTimeout
		{
			get{ return(_pinTimeout); }
			set{ _pinTimeout = value; }
		}

		/// <summary>
		/// The character that can be used to terminate the entry of a key-sequence
		/// (PIN) digital input.
		/// </summary>
        public char EndOfPINChar
		{
			get{ return(_endOfPINChar); }
			set{ _endOfPINChar = value; }
		}

        
		/// <summary>
		/// The amount of time required to transition from a fully closed door to a fully open door.
        /// Door closed position must be set to a value greater than zero for a timed lock strike to be locked.
		/// </summary>
        public ushort BoltInTime
		{
			get{ return(_boltInTime); }
            set { _boltInTime = value; }
		}


		/// <summary>
		/// The amount of time required to transition of a door
		/// from a fully-closed locked position to an open position.
		/// </summary>
        public ushort BoltOutTime
		{
			get{ return(_boltOutTime); }
            set { _boltOutTime = value; }
		}

		/// <summary>
		/// The age of a door out request before it's expired (10th's second)
		/// </summary>
        public ushort AntiPassbackTime
		{
			get{ return(_antiPassbackTime); }
			set{ _antiPassbackTime = value; }
		}

            /// <summary>
            /// Logic level of the LED when the door is granting / shutting off.
            /// </summary>
            public ActiveLevel LEDActiveLevel
            {
                get { return _LED; }
                set { _LED = value; }
            }

        /// <summary>
            /// Logic level of the BEEPER when the door is granting / shutting off.
            /// </summary>
        public ActiveLevel BeeperActiveLevel
        {
            get { return _beeper; }
            set { _beeper = value; }
        }

        /// <summary>
            /// Logic level of the TAMPER when the door is granting / shutting off.
            /// </summary>
        public ActiveLevel TamperActiveLevel
        {
            get { return _tamper; }
            set { _tamper = value; }
        }

        /// <summary>
            /// Logic level of the REX when the door is granting / shutting off.
            /// </summary>
        public ActiveLevel REXActiveLevel
        {
            get { return _REX; }
            set { _REX = value; }
        }

        public ReaderType Reader1
		{
            get { return (_readerType1); }
            set { _readerType1 = value; }
		}

        public ReaderType Reader2
        {
            get { return (_readerType2); }
            set { _readerType2 = value; }
        }

        public IS2000Common.Enums.AntiPassbackType AntiPassbackMode
		{
            get { return (_antiPassbackMode); }
            set { _antiPassbackMode = value; }
		}
	}


}
