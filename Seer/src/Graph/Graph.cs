// Seer base library (the maker's own, in no registry): the directed graph manager with locking and undo.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Seer.BaseLibCS.Graph
{
    /// <summary>
    /// Keeps an in-memory directed graph of nodes keyed by ID. Each child-to-parent edge is
    /// recorded in both a parent map and a child map, and the two are always changed together. One
    /// monitor guards all of this state: GetGraphWriter, GetWriteLock, GetReadLock and
    /// GraphTransaction all take it exclusively and hold it until disposed, and because Monitor is
    /// reentrant the internal methods can lock again on the thread that holds it. Every add,
    /// remove, associate and disassociate logs its inverse action, which RejectChanges replays
    /// newest first and AcceptChanges discards.
    /// </summary>
    public interface IDirectedGraphNode
    {
        Guid ID { get; }
        Guid SecurityId { get; }
        string Name { get; }
        bool CanAddSubNodes { get; }
        bool CanRemoveSubNodes { get; }
        bool IsLeafNode { get; }
        int ImageIndex { get; }
        ICollection<IDirectedGraphNode> DirectParents { get; }
        ICollection<IDirectedGraphNode> DirectChildren { get; }
    }

    public interface IGraphReader : IDisposable
    {
        /// <summary>The nodes that point to the node (its children).</summary>
        IList<IDirectedGraphNode> GetNodesTo(IDirectedGraphNode node);
        /// <summary>The nodes the node points to (its parents).</summary>
        IList<IDirectedGraphNode> GetNodesFrom(IDirectedGraphNode node);
    }

    public interface IGraphWriter : IGraphReader
    {
        void AddNode(IDirectedGraphNode node);
        bool RemoveNode(IDirectedGraphNode node);
        bool AssociateNodes(IDirectedGraphNode child, IDirectedGraphNode parent);
        bool DisassociateNodes(IDirectedGraphNode child, IDirectedGraphNode parent);
        bool AssociationExists(IDirectedGraphNode child, IDirectedGraphNode parent);
        void ClearAllNodes();
    }

    public interface ITrackChanges
    {
        void AcceptChanges();
        void RejectChanges();
    }

    public class NodeTypeDescriptor
    {
        public NodeTypeDescriptor(Type type, string name) { NodeType = type; Name = name; }
        public Type NodeType { get; private set; }
        public string Name { get; private set; }
    }

    /// <summary>Groups graph changes; the changes are tracked by the manager until AcceptChanges/RejectChanges.</summary>
    public class GraphTransaction : IDisposable
    {
        private readonly IDisposable m_lock;
        /// <summary>
        /// Takes the manager's write lock for its lifetime; it neither accepts nor rejects changes
        /// itself.
        /// </summary>
        public GraphTransaction(CGraphManager manager) { m_lock = manager.GetWriteLock(); }
        public void Dispose() { m_lock.Dispose(); }
    }

    public abstract class CGraphManager : ITrackChanges
    {
        /// <summary>
        /// Any Lock or Writer holding this monitor must be disposed on the thread that created it,
        /// because Monitor.Exit throws on any other thread.
        /// </summary>
        private readonly object m_sync = new object();
        private readonly Dictionary<Guid, IDirectedGraphNode> m_nodes = new Dictionary<Guid, IDirectedGraphNode>();
        /// <summary>
        /// m_parents maps a child ID to its parents, and m_children maps a parent ID to its
        /// children; each edge appears in both.
        /// </summary>
        private readonly Dictionary<Guid, List<IDirectedGraphNode>> m_parents = new Dictionary<Guid, List<IDirectedGraphNode>>();
        private readonly Dictionary<Guid, List<IDirectedGraphNode>> m_children = new Dictionary<Guid, List<IDirectedGraphNode>>();
        /// <summary>
        /// Inverse actions, oldest first. m_undoing is set while they run, so that undo actions,
        /// which call the same internal methods, do not log themselves.
        /// </summary>
        private readonly List<Action> m_undo = new List<Action>();
        private bool m_undoing;

        protected CGraphManager(NodeTypeDescriptor[] supportedTypes) { SupportedTypes = supportedTypes; }

        public NodeTypeDescriptor[] SupportedTypes { get; private set; }

        private sealed class Lock : IDisposable
        {
            private object m_o;
            public Lock(object o) { m_o = o; Monitor.Enter(o); }
            /// <summary>
            /// Clearing m_o makes a second Dispose a no-op instead of a second Monitor.Exit.
            /// </summary>
            public void Dispose() { if (m_o != null) { Monitor.Exit(m_o); m_o = null; } }
        }

        private sealed class Writer : IGraphWriter
        {
            private readonly CGraphManager m_mgr;
            private readonly Lock m_lock;
            /// <summary>
            /// The writer holds the monitor for its whole life, so other threads wait until it is
            /// disposed.
            /// </summary>
            public Writer(CGraphManager mgr) { m_mgr = mgr; m_lock = new Lock(mgr.m_sync); }
            public IList<IDirectedGraphNode> GetNodesTo(IDirectedGraphNode node) { return m_mgr.Edges(m_mgr.m_children, node); }
            public IList<IDirectedGraphNode> GetNodesFrom(IDirectedGraphNode node) { return m_mgr.Edges(m_mgr.m_parents, node); }
            public void AddNode(IDirectedGraphNode node) { m_mgr.InternalAddNode(node); }
            public bool RemoveNode(IDirectedGraphNode node) { return m_mgr.InternalRemoveNode(node); }
            public bool AssociateNodes(IDirectedGraphNode child, IDirectedGraphNode parent) { return m_mgr.InternalAssociateNodes(child, parent); }
            public bool DisassociateNodes(IDirectedGraphNode child, IDirectedGraphNode parent) { return m_mgr.InternalDisassociateNodes(child, parent); }
            public bool AssociationExists(IDirectedGraphNode child, IDirectedGraphNode parent)
            {
                return child != null && parent != null && m_mgr.Edges(m_mgr.m_parents, child).Any(p => p.ID == parent.ID);
            }
            public void ClearAllNodes() { m_mgr.InternalClearAllNodes(); }
            public void Dispose() { m_lock.Dispose(); }
        }

        public IGraphWriter GetGraphWriter() { return new Writer(this); }
        public IDisposable GetWriteLock() { return new Lock(m_sync); }
        /// <summary>
        /// upgradeable is ignored: reads take the same exclusive monitor as writes.
        /// </summary>
        public IDisposable GetReadLock(bool upgradeable) { return new Lock(m_sync); }

        private IList<IDirectedGraphNode> Edges(Dictionary<Guid, List<IDirectedGraphNode>> map, IDirectedGraphNode node)
        {
            List<IDirectedGraphNode> list;
            // Returns a copy, so callers can change edges while iterating over the result, as
            // InternalRemoveNode does. A node with no entry gives an empty array.
            lock (m_sync) return map.TryGetValue(node.ID, out list) ? list.ToArray() : new IDirectedGraphNode[0];
        }

        private void Track(Action undo)
        {
            if (!m_undoing) m_undo.Add(undo);
        }

        public bool IsInGraph(IDirectedGraphNode node)
        {
            lock (m_sync) return node != null && m_nodes.ContainsKey(node.ID);
        }

        public List<IDirectedGraphNode> FindAll(Predicate<IDirectedGraphNode> match)
        {
            lock (m_sync) return m_nodes.Values.Where(n => match(n)).ToList();
        }

        /// <summary>Adds the parents of the node (all ancestors when recurse) to result.</summary>
        public void GetMembership(IDirectedGraphNode node, bool recurse, List<IDirectedGraphNode> result)
        {
            Walk(m_parents, node, recurse, result);
        }

        /// <summary>Adds the children of the node (all descendants when recurse) to result.</summary>
        public void GetMembers(IDirectedGraphNode node, bool recurse, List<IDirectedGraphNode> result)
        {
            Walk(m_children, node, recurse, result);
        }

        private void Walk(Dictionary<Guid, List<IDirectedGraphNode>> map, IDirectedGraphNode node, bool recurse, List<IDirectedGraphNode> result)
        {
            foreach (var n in Edges(map, node))
            {
                // Nodes already in result, including those the caller put there, are skipped and
                // not descended into. Shared ancestors are therefore listed once, and a cycle
                // can't recurse forever.
                if (result.Any(r => r.ID == n.ID)) continue;
                result.Add(n);
                if (recurse) Walk(map, n, true, result);
            }
        }

        protected virtual void InternalAddNode(IDirectedGraphNode newNode)
        {
            lock (m_sync)
            {
                // A node with the same ID is replaced; its undo removes the node by that ID.
                m_nodes[newNode.ID] = newNode;
                Track(() => InternalRemoveNode(newNode));
            }
        }

        protected virtual bool InternalRemoveNode(IDirectedGraphNode removeNode)
        {
            lock (m_sync)
            {
                if (!m_nodes.ContainsKey(removeNode.ID)) return false;
                // Edges are removed before the node, so their undo entries come earlier in the
                // log. Replayed newest first, the node is re-added before its edges are restored.
                foreach (var p in Edges(m_parents, removeNode)) InternalDisassociateNodes(removeNode, p);
                foreach (var c in Edges(m_children, removeNode)) InternalDisassociateNodes(c, removeNode);
                m_nodes.Remove(removeNode.ID);
                Track(() => InternalAddNode(removeNode));
                return true;
            }
        }

        protected virtual bool InternalAssociateNodes(IDirectedGraphNode childNode, IDirectedGraphNode parentNode, bool suppressCycleCheck = false)
        {
            lock (m_sync)
            {
                // An edge that already exists returns false and logs nothing.
                if (Edges(m_parents, childNode).Any(p => p.ID == parentNode.ID)) return false;
                if (!suppressCycleCheck)
                {
                    // Example: with A a child of B, associating B under A collects A's ancestors
                    // {B}. B is the child, so the call throws. Linking a node to itself also
                    // throws.
                    var ancestors = new List<IDirectedGraphNode>();
                    GetMembership(parentNode, true, ancestors);
                    if (parentNode.ID == childNode.ID || ancestors.Any(a => a.ID == childNode.ID))
                        throw new InvalidOperationException(string.Format("Adding {0} to {1} would make a cycle", childNode.Name, parentNode.Name));
                }
                Add(m_parents, childNode, parentNode);
                Add(m_children, parentNode, childNode);
                Track(() => InternalDisassociateNodes(childNode, parentNode));
                return true;
            }
        }

        protected virtual bool InternalDisassociateNodes(IDirectedGraphNode childNode, IDirectedGraphNode parentNode)
        {
            lock (m_sync)
            {
                bool removed = Remove(m_parents, childNode, parentNode);
                Remove(m_children, parentNode, childNode);
                // Only an edge that was in the parent map is logged. Its undo restores the edge
                // with the cycle check off, since the edge existed before.
                if (removed) Track(() => InternalAssociateNodes(childNode, parentNode, true));
                return removed;
            }
        }

        private static void Add(Dictionary<Guid, List<IDirectedGraphNode>> map, IDirectedGraphNode key, IDirectedGraphNode value)
        {
            List<IDirectedGraphNode> list;
            if (!map.TryGetValue(key.ID, out list)) map[key.ID] = list = new List<IDirectedGraphNode>();
            list.Add(value);
        }

        private static bool Remove(Dictionary<Guid, List<IDirectedGraphNode>> map, IDirectedGraphNode key, IDirectedGraphNode value)
        {
            List<IDirectedGraphNode> list;
            return map.TryGetValue(key.ID, out list) && list.RemoveAll(n => n.ID == value.ID) > 0;
        }

        private void InternalClearAllNodes()
        {
            lock (m_sync)
            {
                // The undo log is cleared along with the nodes, so neither the clear nor any
                // earlier change can be rejected afterwards.
                m_nodes.Clear(); m_parents.Clear(); m_children.Clear(); m_undo.Clear();
            }
        }

        public void AcceptChanges()
        {
            lock (m_sync) m_undo.Clear();
        }

        /// <summary>Undoes the graph changes made since the last AcceptChanges, newest first.</summary>
        public void RejectChanges()
        {
            lock (m_sync)
            {
                m_undoing = true;
                try
                {
                    // Newest first, so each undo sees the state right after its own change. The
                    // finally clears the log and m_undoing even if an action throws; the older
                    // actions then never run.
                    for (int i = m_undo.Count - 1; i >= 0; i--) m_undo[i]();
                }
                finally
                {
                    m_undo.Clear();
                    m_undoing = false;
                }
            }
        }
    }
}
