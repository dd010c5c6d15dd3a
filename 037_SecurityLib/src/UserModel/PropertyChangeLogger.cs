/*
 * Logs, at Detailed level, every PropertyChanged event an entity raises while this object is
 * alive, optionally with start and done lines. The constructor subscribes to the entity, and
 * Dispose unsubscribes and drops both references, so it is meant to wrap a block of edits, for
 * example in a using statement.
 */
using System;
using Seer.BaseLibCS;

namespace UserModel
{
  public class PropertyChangeLogger : IDisposable
  {
    private Logger _logger;
    private CUserModelBase _entity;
    private bool _logStartEnd = false;

    private const string StartText = "Starting modifications on {0}";
    private const string ChangeText = "Changing {0} on {1} from '{2}' to '{3}'";
    private const string DoneText = "Done making modifications to {0}";

    public PropertyChangeLogger(CUserModelBase entity, Logger logger) : this(entity, logger, false) { }

    public PropertyChangeLogger(CUserModelBase entity, Logger logger, bool logStartEnd)
    {
      this._entity = entity;
      this._entity.PropertyChanged += new EventHandler<ValueChangedEventArgs<object>>(Entity_PropertyChanged);
      this._logger = logger;
      this._logStartEnd = logStartEnd;
      if (_logStartEnd)
      {
        this._logger.Log(LogLevels.Detailed, "ChangeProperty", StartText, _entity);
      }
    }

    private void Entity_PropertyChanged(object sender, ValueChangedEventArgs<object> e)
    {
      // Setters raise the event before writing, so for a rename of "bob" to "rob" the entity
      // argument still shows the old name: "Changing Name on bob from 'bob' to 'rob'".
      this._logger.Log(LogLevels.Detailed, "ChangeProperty", ChangeText, e.Name, _entity, e.PreviousValue, e.NewValue);
    }

    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (this._logStartEnd)
        {
          this._logger.Log(LogLevels.Detailed, "ChangeProperty", DoneText, _entity);
        }
        // Unsubscribing stops later edits from being logged and keeps the entity from holding a
        // reference to this logger.
        this._entity.PropertyChanged -= Entity_PropertyChanged;
        this._entity = null;
        this._logger = null;
      }
    }

  }
}
