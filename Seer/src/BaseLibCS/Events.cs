// Seer base library (the maker's own, in no registry): the event broker (publish/subscribe within the process).
using System;
using System.Collections.Generic;

namespace Seer.Events
{
    /// <summary>
    /// Subscribe stores only the action and the filter, so the option and keepAlive have no effect
    /// and every handler runs synchronously on the thread that calls Publish.
    /// </summary>
    public enum ThreadOption { Publisher, Background }

    public abstract class EventBase { }

    public class Event<T> : EventBase
    {
        /// <summary>
        /// Each entry pairs a handler with its optional filter; the list is also the lock used by
        /// Subscribe and Publish.
        /// </summary>
        private readonly List<KeyValuePair<Action<T>, Predicate<T>>> m_subscribers = new List<KeyValuePair<Action<T>, Predicate<T>>>();

        public void Subscribe(Action<T> action) { Subscribe(action, ThreadOption.Publisher, false, null); }
        public void Subscribe(Action<T> action, ThreadOption option) { Subscribe(action, option, false, null); }

        public void Subscribe(Action<T> action, ThreadOption option, bool keepAlive, Predicate<T> filter)
        {
            // Subscribing the same action twice adds a second entry, so that action then runs
            // twice per publish.
            lock (m_subscribers) m_subscribers.Add(new KeyValuePair<Action<T>, Predicate<T>>(action, filter));
        }

        public void Publish(T args)
        {
            KeyValuePair<Action<T>, Predicate<T>>[] subscribers;
            // Publish takes a snapshot under the lock, so a handler may subscribe while Publish is
            // running. A new subscriber is reached only from the next publish on.
            lock (m_subscribers) subscribers = m_subscribers.ToArray();
            foreach (var s in subscribers)
            {
                // A null filter means always deliver. An exception from any handler stops the
                // remaining handlers and reaches the publisher.
                if (s.Value == null || s.Value(args)) s.Key(args);
            }
        }
    }

    public interface IEventAggregator
    {
        TEvent GetEvent<TEvent>() where TEvent : EventBase, new();
    }

    public class EventAggregator : IEventAggregator
    {
        private readonly Dictionary<Type, EventBase> m_events = new Dictionary<Type, EventBase>();

        public TEvent GetEvent<TEvent>() where TEvent : EventBase, new()
        {
            lock (m_events)
            {
                EventBase e;
                // Creates one instance per event type on first request and hands the same instance
                // to every caller, so publishers and subscribers of a type meet on it.
                if (!m_events.TryGetValue(typeof(TEvent), out e)) m_events[typeof(TEvent)] = e = new TEvent();
                return (TEvent)e;
            }
        }
    }

    public class EventBroker : EventAggregator
    {
        /// <summary>
        /// Process-wide shared aggregator.
        /// </summary>
        public static readonly EventBroker Instance = new EventBroker();
    }

    public class ServiceEventArgs
    {
        public ServiceEventArgs(string action, object tag = null) { Action = action; Tag = tag; }
        public string Action { get; private set; }
        public object Tag { get; private set; }
    }

    public class ServiceEvent : Event<ServiceEventArgs>
    {
        /// <summary>
        /// Action strings published inside ServiceEventArgs.
        /// </summary>
        public const string ChangedUserModel = "ChangedUserModel";
        public const string ChangedSecurityProfile = "ChangedSecurityProfile";
    }
}

namespace Seer.Exceptions
{
    public class SecurityRightNotFoundException : Exception
    {
        public SecurityRightNotFoundException(string message) : base(message) { }
    }

    public class UndefinedIdException : Exception
    {
        public UndefinedIdException(string message) : base(message) { }
    }
}

namespace Seer.Concurrency
{
    public static class MultiThreadPool
    {
        public static void Execute(Action action)
        {
            // The action runs later on a pool thread, and the caller does not wait for it.
            System.Threading.ThreadPool.QueueUserWorkItem(_ => action());
        }
    }
}

namespace Seer.DataExtensions
{
    using System.Data;

    public static class DataExtensions
    {
        /// <summary>First row whose named columns (names matched without case) equal the given values, or null.</summary>
        public static DataRow Find(this DataTable table, params KeyValuePair<string, object>[] keys)
        {
            foreach (DataRow row in table.Rows)
            {
                // Deleted and detached rows are skipped, because reading a deleted row's current
                // values throws.
                if (row.RowState == DataRowState.Deleted || row.RowState == DataRowState.Detached) continue;
                bool match = true;
                foreach (var k in keys)
                {
                    // A key matches when the values are equal or their string forms are equal, so
                    // an int 5 in the cell matches the key "5". With no keys the first live row is
                    // returned; an unknown column name throws.
                    if (!Equals(row[k.Key], k.Value) && row[k.Key].ToString() != Convert.ToString(k.Value)) { match = false; break; }
                }
                if (match) return row;
            }
            return null;
        }

        /// <summary>Whether a modified row's current value of the column differs from its original one.</summary>
        public static bool ValueChanged(this DataRow row, string column)
        {
            // Added, Unchanged and Deleted rows always give false; only a Modified row has both
            // versions to compare.
            if (row.RowState != DataRowState.Modified) return false;
            return !Equals(row[column, DataRowVersion.Original], row[column, DataRowVersion.Current]);
        }
    }
}
