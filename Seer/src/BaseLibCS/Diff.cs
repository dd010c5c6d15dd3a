// Seer base library (the maker's own, in no registry): change descriptions and event arguments.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Seer.BaseLibCS
{
    /// <summary>
    /// Records one named property's value before and after a change; for example, ToString gives
    /// "Title: A -&gt; B".
    /// </summary>
    public class PropertyDifference
    {
        public PropertyDifference(string name, object originalValue, object newValue)
        {
            Name = name; OriginalValue = originalValue; NewValue = newValue;
        }
        public string Name { get; private set; }
        public object OriginalValue { get; private set; }
        public object NewValue { get; private set; }
        public override string ToString() { return string.Format("{0}: {1} -> {2}", Name, OriginalValue, NewValue); }
    }

    /// <summary>
    /// The base values hold the whole original and latest lists. The added and removed items are
    /// not computed here; they are only what callers report through MarkItemAdded and
    /// MarkItemRemoved.
    /// </summary>
    public class ListDifference<T> : PropertyDifference
    {
        private readonly List<T> m_added = new List<T>();
        private readonly List<T> m_removed = new List<T>();
        public ListDifference(string name, IList<T> original, IList<T> latest) : base(name, original, latest) { }
        public void MarkItemAdded(T item) { m_added.Add(item); }
        public void MarkItemRemoved(T item) { m_removed.Add(item); }
        /// <summary>
        /// Each read returns a new array copy, so callers cannot change the recorded lists.
        /// </summary>
        public T[] ItemsAdded { get { return m_added.ToArray(); } }
        public T[] ItemsRemoved { get { return m_removed.ToArray(); } }
    }

    public class ListComparator<T>
    {
        public ListComparator(IEnumerable<T> list1, IEnumerable<T> list2)
        {
            var l1 = list1.ToList(); var l2 = list2.ToList();
            // Contains compares with Equals and duplicates are kept: list1 {1,1,2} and list2 {2,3}
            // give OnlyInList1 {1,1} and OnlyInList2 {3}. Each Contains scans the whole other
            // list.
            OnlyInList1 = l1.Where(x => !l2.Contains(x)).ToList();
            OnlyInList2 = l2.Where(x => !l1.Contains(x)).ToList();
        }
        public List<T> OnlyInList1 { get; private set; }
        public List<T> OnlyInList2 { get; private set; }
    }

    public class ValueChangedEventArgs<T> : EventArgs
    {
        public ValueChangedEventArgs(T previousValue, T newValue, string name)
        {
            PreviousValue = previousValue; NewValue = newValue; Name = name;
        }
        public string Name { get; private set; }
        public T PreviousValue { get; private set; }
        public T NewValue { get; private set; }
    }

    public class ValueEventArgs<T> : EventArgs
    {
        public ValueEventArgs(T value) { Value = value; }
        public T Value { get; private set; }
    }
}
