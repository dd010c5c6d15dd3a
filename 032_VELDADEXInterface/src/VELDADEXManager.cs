/*
 * Singleton manager that keeps VELDADEXController objects keyed by controller ID and passes
 * commands to them. Public request methods build an ISCommand with named parameters and enqueue it
 * on the shared _commandQueue under _commandLock. After Start, a timer runs
 * CommandWatcher(object). That method drains the queue into each target controller's own queue,
 * and only while active is set. It then runs ProcessQueues asynchronously on every controller that
 * reports work. Controller events come back through EventAvailable into AddResponseToQueue.
 * Commands only move once Start has run, and Pause leaves them waiting here.
 */
using IS2000Common;
using IS2000Common.BaseClass;
using IS2000Common.Enums;
using System;
using System.Collections.Generic;
using System.Threading;

namespace VELDADEXInterface
{
	public class VELDADEXManager : Manager
	{
		/// <summary>
		/// Delegate passed to the poll timer; set in Start.
		/// </summary>
		private TimerCallback tcb;

		/// <summary>
		/// Kept in a field so the timer stays referenced, and keeps firing, for as long as the
		/// manager runs.
		/// </summary>
		private Timer _pollTimer;

		private static readonly VELDADEXManager _instance;

		/// <summary>
		/// Milliseconds before the first timer callback.
		/// </summary>
		private static readonly int TIMER_START_DELAY;

		/// <summary>
		/// Milliseconds between timer callbacks.
		/// </summary>
		private static readonly int COMMANDWATCHER_HEARTBEAT;

		public static VELDADEXManager Instance
		{
			get
			{
				return VELDADEXManager._instance;
			}
		}

		/// <summary>
		/// The instance is created before the two constants are assigned. This is harmless because
		/// the instance constructor uses neither of them.
		/// </summary>
		static VELDADEXManager()
		{
			VELDADEXManager._instance = new VELDADEXManager();
			VELDADEXManager.TIMER_START_DELAY = 1000;
			VELDADEXManager.COMMANDWATCHER_HEARTBEAT = 50;
		}

		public VELDADEXManager()
		{
		}

		/// <summary>
		/// Single-endpoint form: the secondary address is empty and the secondary port is 0.
		/// </summary>
		public override bool AddController(string ipAddress, int port, uint controllerID)
		{
			return this.AddController(ipAddress, string.Empty, port, 0, controllerID);
		}

		/// <summary>
		/// A duplicate ID returns false and creates nothing. The handler is subscribed before
		/// Connect, so any event raised while connecting already reaches AddResponseToQueue. The
		/// controller is added to the dictionary only after Connect returns.
		/// </summary>
		public bool AddController(string primaryAddress, string secondaryAddress, int primaryPort, int secondaryPort, uint controllerID)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				return false;
			}
			VELDADEXController veldaDexController = new VELDADEXController(controllerID, primaryAddress, secondaryAddress, primaryPort, secondaryPort);
			veldaDexController.EventAvailable += new ISEventHandler(this.AddResponseToQueue);
			veldaDexController.Connect();
			this._controllers.Add(controllerID, veldaDexController);
			return true;
		}

		/// <summary>
		/// Takes separate primary and secondary endpoints for the RCGIF and ELI connections.
		/// Duplicate handling and the connect order are the same as in the other overload.
		/// </summary>
		public bool AddController(string rcgifPrimaryAddress, string rcgifSecondaryAddress, string eliPrimaryAddress, string eliSecondaryAddress, int rcgifPrimaryPort, int rcgifSecondaryPort, int eliPrimaryPort, int eliSecondaryPort, uint controllerID)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				return false;
			}
			VELDADEXController veldaDexController = new VELDADEXController(controllerID, rcgifPrimaryAddress, rcgifSecondaryAddress, eliPrimaryAddress, eliSecondaryAddress, rcgifPrimaryPort, rcgifSecondaryPort, eliPrimaryPort, eliSecondaryPort);
			veldaDexController.EventAvailable += new ISEventHandler(this.AddResponseToQueue);
			veldaDexController.Connect();
			this._controllers.Add(controllerID, veldaDexController);
			return true;
		}

		/// <summary>
		/// An unknown controller ID drops the call silently, and nothing is queued.
		/// </summary>
		public void CallElevator(uint controllerID, ushort terminalID, uint tempPassengerID, byte sourceFloor, byte sourceSide, byte destinationFloor, byte destinationSide)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.CallElevator
				};
				// Parameters are looked up by these string keys, so renaming one changes what the
				// receiving side finds under it.
				command.Parameters.Add("terminalID", terminalID);
				command.Parameters.Add("userID", tempPassengerID);
				command.Parameters.Add("sourceFloor", sourceFloor);
				command.Parameters.Add("sourceSide", sourceSide);
				command.Parameters.Add("destFloor", destinationFloor);
				command.Parameters.Add("destinationSide", destinationSide);
				// Enter and Exit inside try/finally act like a lock statement. The queue is shared
				// with the timer thread, which dequeues under the same lock.
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}

		protected override void CommandWatcher()
		{
		}

		/// <summary>
		/// Runs CommandWatcher(object) every 50 ms, starting one second from now.
		/// </summary>
		public override void Start()
		{
			Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Concat(DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - Starting VeldadexManager thread..."));
			this.running = true;
			// The TimerCallback signature takes an object, so this binds the
			// CommandWatcher(object) overload and not the empty parameterless one.
			this.tcb = new TimerCallback(VELDADEXManager.Instance.CommandWatcher);
			this._pollTimer = new Timer(this.tcb, null, VELDADEXManager.TIMER_START_DELAY, VELDADEXManager.COMMANDWATCHER_HEARTBEAT);
		}

		/// <summary>
		/// Holds queued commands in the manager queue until Resume.
		/// </summary>
		public override void Pause()
		{
			lock (this._commandLock)
			{
				this.active = false;
			}
		}

		/// <summary>
		/// Setting active under _commandLock means the flag changes between dequeues and never
		/// during one.
		/// </summary>
		public override void Resume()
		{
			lock (this._commandLock)
			{
				this.active = true;
			}
		}

		/// <summary>
		/// Timer callback: hands the queued commands to their controllers, then lets every
		/// controller process its queues (reconnects, heartbeats, one command).
		/// </summary>
		protected override void CommandWatcher(object placeholderObject)
		{
			// After Stop clears running, any later timer ticks return here without doing anything.
			if (!this.running)
			{
				return;
			}
			try
			{
				// The lock is held only while one command is dequeued, so callers can keep
				// enqueuing while QueueCommand runs. For example, with 3 commands queued and
				// active true, three passes move them all and the fourth finds nothing and breaks.
				// When inactive, the first pass breaks and leaves every command in place.
				while (true)
				{
					ISCommand command = null;
					lock (this._commandLock)
					{
						if (this.active && this._commandQueue.Count > 0)
						{
							command = this._commandQueue.Dequeue();
						}
					}
					if (command == null)
					{
						break;
					}
					Controller controller;
					// A command whose controller has since been removed is dequeued and then
					// discarded.
					if (this._controllers.TryGetValue(command.ControllerID, out controller))
					{
						((VELDADEXController)controller).QueueCommand(command);
					}
				}
				// Iterates over a copied list so the loop does not enumerate the live dictionary
				// while controllers are being invoked.
				foreach (Controller controller1 in new List<Controller>(this._controllers.Values))
				{
					if (controller1.NeedsProcessQueue())
					{
						Manager.ProcessControllerQueue processControllerQueue = new Manager.ProcessControllerQueue(controller1.ProcessQueues);
						// BeginInvoke runs ProcessQueues on a pool thread, so this callback
						// returns without waiting for it. The delegate is passed as state so the
						// completion callback can call EndInvoke on it.
						processControllerQueue.BeginInvoke(new AsyncCallback(this.FinishedProcessingQueue), processControllerQueue);
					}
				}
			}
			catch (Exception exception)
			{
				// Exceptions are logged and the tick ends, but the timer keeps firing.
				Logger.Instance.LogException(ISLoggingLevel.Exception, exception);
			}
		}

		/// <summary>
		/// Completes the asynchronous ProcessQueues call. EndInvoke rethrows anything that call
		/// threw, and the empty catch discards it.
		/// </summary>
		protected override void FinishedProcessingQueue(IAsyncResult ar)
		{
			try
			{
				((Manager.ProcessControllerQueue)ar.AsyncState).EndInvoke(ar);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Queues a WRITEISDATA command with MaskType AccessDenied, an empty UserID, and the given
		/// DOP and floor.
		/// </summary>
		public void GenerateAccessDenied(uint controllerID, ushort dop, ushort floor)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.WRITEISDATA
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "AccessDenied");
					command.Parameters.Add("UserID", "");
					command.Parameters.Add("DOP", dop);
					command.Parameters.Add("Floor", floor);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}
		/// <summary>
		/// Returns true both when the controller is removed and when the ID is absent. It returns
		/// false only if a step throws.
		/// </summary>
		public override bool RemoveController(uint controllerID)
		{
			bool flag = true;
			try
			{
				if (this._controllers.ContainsKey(controllerID))
				{
					VELDADEXController item = (VELDADEXController)this._controllers[controllerID];
					ISMessage iSMessage = new ISMessage()
					{
						ControllerID = controllerID,
						CommandType = ISCommandType.DELETE_CONTROLLER,
						PointType = ISPoint.NOTAPPLICABLE
					};
					// For controller 42 this gives "PO003|<date and time>|42|CONTROLLER|||". Note
					// that the date format has two spaces before the time.
					string[] strArrays = new string[] { "PO003|", DateTime.Now.ToString("MMM dd, yyyy  HH:mm:ss"), "|", controllerID.ToString(), "|CONTROLLER|||" };
					iSMessage.results.Add("event0", string.Concat(strArrays));
					// The DELETE_CONTROLLER message is queued before removal. The controller
					// leaves the dictionary before Disconnect, so commands still queued for it are
					// dropped by the watcher.
					this.AddResponseToQueue(this, new ISMessageArgs()
					{
						message = iSMessage
					});
					this._controllers.Remove(controllerID);
					item.Disconnect();
				}
			}
			catch
			{
				flag = false;
			}
			return flag;
		}
		/// <summary>
		/// Global masks carry a floor list for every panel; local masks carry one VELDADEXMask for a
		/// single panel. All four use SETMODE and differ only in MaskType.
		/// </summary>
		public void SetGlobalDOPMask(uint controllerID, ACSState state, List<VELDADEXFloor> floors)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.SETMODE
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "GlobalDOPMask");
					// Any ACSState value, Both included, is stored as given; nothing here checks
					// it.
					command.Parameters.Add("state", state);
					command.Parameters.Add("floors", floors);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Same as SetGlobalDOPMask but with MaskType GlobalCOPMask.
		/// </summary>
		public void SetGlobalCOPMask(uint controllerID, ACSState state, List<VELDADEXFloor> floors)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.SETMODE
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "GlobalCOPMask");
					command.Parameters.Add("state", state);
					command.Parameters.Add("floors", floors);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Takes a single mask rather than a floor list; the mask is stored under the key "mask".
		/// </summary>
		public void SetLocalDOPMask(uint controllerID, ACSState state, VELDADEXMask mask)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.SETMODE
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "LocalDOPMask");
					command.Parameters.Add("state", state);
					command.Parameters.Add("mask", mask);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Same as SetLocalDOPMask but with MaskType LocalCOPMask.
		/// </summary>
		public void SetLocalCOPMask(uint controllerID, ACSState state, VELDADEXMask mask)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.SETMODE
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "LocalCOPMask");
					command.Parameters.Add("state", state);
					command.Parameters.Add("mask", mask);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Queues WRITEISDATA with MaskType COPOpenCall, carrying the open time, the user ID and
		/// the mask.
		/// </summary>
		public void AccessGrantedCOP(uint controllerID, ushort openTime, string userID, VELDADEXMask mask)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.WRITEISDATA
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "COPOpenCall");
					command.Parameters.Add("OpenTime", openTime);
					command.Parameters.Add("UserID", userID);
					command.Parameters.Add("mask", mask);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Same as AccessGrantedCOP except that MaskType is DOPOpenCall.
		/// </summary>
		public void AccessGrantedDOP(uint controllerID, ushort openTime, string userID, VELDADEXMask mask)
		{
			if (this._controllers.ContainsKey(controllerID))
			{
				VELDADEXController controller = (VELDADEXController)this._controllers[controllerID];
				ISCommand command = new ISCommand(controllerID, 0)
				{
					CommandType = ISCommandType.WRITEISDATA
				};
				object obj = this._commandLock;
				Monitor.Enter(obj);
				try
				{
					command.Parameters.Add("MaskType", "DOPOpenCall");
					command.Parameters.Add("OpenTime", openTime);
					command.Parameters.Add("UserID", userID);
					command.Parameters.Add("mask", mask);
					this._commandQueue.Enqueue(command);
				}
				finally
				{
					Monitor.Exit(obj);
				}
			}
		}
		public override void Stop()
		{
			try
			{
				Logger.Instance.LoggerWriteLine(ISLoggingLevel.VERBOSE, string.Concat(DateTime.Now.ToString("MMM dd, yyyy HH:mm:ss:fff"), " - Stopping VeldadexManager thread..."));
				// Cleared first so that timer ticks arriving during shutdown return at once.
				this.running = false;
				// Controllers are disconnected but stay in the dictionary. If one Disconnect
				// throws, the remaining controllers and base.Stop are skipped and the exception is
				// logged as CRITICAL.
				foreach (uint key in this._controllers.Keys)
				{
					VELDADEXController item = (VELDADEXController)this._controllers[key];
					item.Disconnect();
				}
				base.Stop();
			}
			catch (Exception exception)
			{
				Logger.Instance.LogException(ISLoggingLevel.CRITICAL, exception);
			}
		}
	}
}
