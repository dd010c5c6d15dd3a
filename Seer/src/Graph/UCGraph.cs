// Seer base library (the maker's own, in no registry): the tree view of a directed graph (users and groups in 037), with
// drag and drop between its nodes. The hooks are overridden by the control that shows a given graph.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace Seer.BaseLibCS.Graph
{
    public class GraphViewOptions
    {
        public bool ShowIcons { get; set; }
    }

    public class UCGraph : UserControl
    {
        protected TreeListColumn NameColumn;
        protected TreeListColumn IDColumn;
        protected TreeListColumn StateColumn;
        protected TreeListColumn EnabledColumn;

        public UCGraph()
        {
            NameColumn = new TreeListColumn { Name = "NameColumn", Caption = "Name", FieldName = "Name", VisibleIndex = 0 };
            IDColumn = new TreeListColumn { Name = "IDColumn", Caption = "ID", FieldName = "ID", Visible = false };
            StateColumn = new TreeListColumn { Name = "StateColumn", Caption = "State", FieldName = "State", Visible = false };
            EnabledColumn = new TreeListColumn { Name = "EnabledColumn", Caption = "Enabled", FieldName = "Enabled", Visible = false };
            GraphTreeList = new TreeList { Dock = DockStyle.Fill, AllowDrop = true, HideSelection = false };
            GraphTreeList.Columns.AddRange(new[] { NameColumn, IDColumn, StateColumn, EnabledColumn });
            GraphTreeList.ItemDrag += (s, e) => GraphTreeList.DoDragDrop(new DataObject(typeof(TreeListNode).FullName, e.Item), DragDropEffects.Move | DragDropEffects.Copy);
            GraphTreeList.DragEnter += (s, e) => HandleDragAround(s, e);
            GraphTreeList.DragOver += (s, e) => HandleDragAround(s, e);
            GraphTreeList.DragDrop += (s, e) => HandleDragDrop(s, e);
            GraphTreeList.BeforeFocusNode += (s, e) => HandleBeforeFocusNode(s, e);
            GraphViewOptions = new GraphViewOptions();
            Controls.Add(GraphTreeList);
        }

        public TreeList GraphTreeList { get; private set; }
        public GraphViewOptions GraphViewOptions { get; private set; }
        public string DisplayName { get; set; }

        /// <summary>Rebuilds the tree from the root nodes that GetRootNodesToLoad gives.</summary>
        public void Reload()
        {
            GraphTreeList.BeginUpdate();
            try
            {
                GraphTreeList.ClearNodes();
                foreach (var node in GetRootNodesToLoad()) AddNodeToTree(node, null);
                ExpandNodesIfNeeded();
            }
            finally
            {
                GraphTreeList.EndUpdate();
            }
        }

        /// <summary>Saves the changes made through the tree.</summary>
        public void Save()
        {
            SaveGraph();
        }

        /// <summary>Adds the graph node with its members under parentNode (the top level when null); a node already there is kept.</summary>
        protected TreeListNode AddNodeToTree(IDirectedGraphNode node, TreeListNode parentNode)
        {
            var siblings = parentNode != null ? parentNode.Nodes : GraphTreeList.Nodes;
            var treeNode = siblings.FirstOrDefault(n => n.Tag is IDirectedGraphNode && ((IDirectedGraphNode)n.Tag).ID == node.ID);
            if (treeNode != null) return treeNode;
            treeNode = GraphTreeList.AppendNode(node.Name, parentNode, node);
            if (GraphViewOptions.ShowIcons) treeNode.StateImageIndex = node.ImageIndex;
            foreach (var child in node.DirectChildren) AddNodeToTree(child, treeNode);
            return treeNode;
        }

        protected void RemoveNodeFromTree(TreeListNode node)
        {
            GraphTreeList.DeleteNode(node);
        }

        protected virtual List<IDirectedGraphNode> GetRootNodesToLoad()
        {
            return new List<IDirectedGraphNode>();
        }

        protected virtual void SaveGraph()
        {
        }

        /// <summary>Moves sourceNode under parentNode (out of its group when parentNode is null).</summary>
        protected virtual void MoveNode(TreeListNode sourceNode, TreeListNode parentNode)
        {
        }

        protected virtual void ExpandNodesIfNeeded()
        {
            foreach (var node in GraphTreeList.Nodes) node.Expand();
        }

        protected virtual void HandleBeforeFocusNode(object sender, BeforeFocusNodeEventArgs e)
        {
        }

        /// <summary>A tree node may be dropped onto a node that takes sub nodes and is not inside it, or onto empty space.</summary>
        protected virtual void HandleDragAround(object sender, DragEventArgs e)
        {
            TreeListNode source, target;
            e.Effect = GetMoveTarget(e, out source, out target) ? DragDropEffects.Move : DragDropEffects.None;
        }

        protected virtual void HandleDragDrop(object sender, DragEventArgs e)
        {
            TreeListNode source, target;
            if (GetMoveTarget(e, out source, out target)) MoveNode(source, target);
        }

        private bool GetMoveTarget(DragEventArgs e, out TreeListNode source, out TreeListNode target)
        {
            source = e.Data.GetData(typeof(TreeListNode).FullName) as TreeListNode;
            target = GraphTreeList.CalcHitInfo(GraphTreeList.PointToClient(new Point(e.X, e.Y))).Node;
            if (source == null) return false;
            if (target == null) return true;
            var parent = target.Tag as IDirectedGraphNode;
            for (var n = target; n != null; n = n.ParentNode)
                if (n == source) return false;
            return parent != null && parent.CanAddSubNodes && target != source.ParentNode;
        }
    }
}
