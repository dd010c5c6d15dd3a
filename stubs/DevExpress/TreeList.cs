// Stand-in for the DevExpress tree list (no registry serves it): TreeList, TreeListNode, TreeListColumn, hit-testing and
// the focus event, with only the members that 037's UCUserGraph and the Seer UCGraph base call, built on a WinForms TreeView.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.Utils
{
    /// <summary>
    /// Imitates the DevExpress tree list on a WinForms TreeView. Columns and their options are only
    /// stored, so cells show nothing but each node's text. StateImageIndex sets the node's ordinary
    /// image rather than a separate state image. BeforeFocusNode is raised from the TreeView's
    /// BeforeSelect, and setting CanFocus to false cancels the selection.
    /// </summary>
    public enum HorzAlignment { Default, Near, Center, Far }

    public class TextOptions
    {
        public HorzAlignment HAlignment { get; set; }
    }

    public class AppearanceOptions
    {
        public bool UseTextOptions { get; set; }
    }

    public class AppearanceObject
    {
        public AppearanceObject() { Options = new AppearanceOptions(); TextOptions = new TextOptions(); }
        public AppearanceOptions Options { get; private set; }
        public TextOptions TextOptions { get; private set; }
    }
}

namespace DevExpress.XtraTreeList.Columns
{
    public class TreeListOptionsColumn
    {
        public bool AllowEdit { get; set; } = true;
        public bool AllowMove { get; set; } = true;
        public bool AllowMoveToCustomizationForm { get; set; } = true;
        public bool AllowSize { get; set; } = true;
        public bool AllowSort { get; set; } = true;
        public bool ReadOnly { get; set; }
        public bool FixedWidth { get; set; }
    }

    /// <summary>A column of the tree list: kept as plain values; the tree shows the node text only.</summary>
    public class TreeListColumn
    {
        public TreeListColumn() { OptionsColumn = new TreeListOptionsColumn(); AppearanceCell = new AppearanceObject(); Visible = true; }
        public string Name { get; set; }
        public string Caption { get; set; }
        public string FieldName { get; set; }
        public bool Visible { get; set; }
        public int VisibleIndex { get; set; }
        public int Width { get; set; }
        public TreeListOptionsColumn OptionsColumn { get; private set; }
        public AppearanceObject AppearanceCell { get; private set; }
    }
}

namespace DevExpress.XtraTreeList.Nodes
{
    /// <summary>A node of the tree list: a TreeNode whose Tag holds the shown object.</summary>
    public class TreeListNode : TreeNode
    {
        public TreeListNode ParentNode { get { return Parent as TreeListNode; } }

        public new IEnumerable<TreeListNode> Nodes
        {
            get { foreach (TreeNode n in base.Nodes) yield return (TreeListNode)n; }
        }

        public int StateImageIndex
        {
            get { return ImageIndex; }
            set { ImageIndex = value; SelectedImageIndex = value; }
        }

        public TreeListNode AddChild(string text, object tag)
        {
            var node = new TreeListNode { Text = text, Tag = tag };
            base.Nodes.Add(node);
            return node;
        }
    }
}

namespace DevExpress.XtraTreeList
{
    public class BeforeFocusNodeEventArgs : System.EventArgs
    {
        public BeforeFocusNodeEventArgs(TreeListNode oldNode, TreeListNode node) { OldNode = oldNode; Node = node; CanFocus = true; }
        public TreeListNode OldNode { get; private set; }
        public TreeListNode Node { get; private set; }
        public bool CanFocus { get; set; }
    }

    public delegate void BeforeFocusNodeEventHandler(object sender, BeforeFocusNodeEventArgs e);

    public class TreeListHitInfo
    {
        public TreeListHitInfo(TreeListNode node) { Node = node; }
        public TreeListNode Node { get; private set; }
    }

    /// <summary>The tree list: a TreeView of TreeListNodes with columns, hit-testing and a cancellable focus change.</summary>
    public class TreeList : TreeView
    {
        public TreeList() { Columns = new List<TreeListColumn>(); }

        public List<TreeListColumn> Columns { get; private set; }

        /// <summary>The images of the nodes (TreeListNode.StateImageIndex).</summary>
        public new ImageList StateImageList
        {
            get { return ImageList; }
            set { ImageList = value; }
        }

        public new IEnumerable<TreeListNode> Nodes
        {
            get { foreach (TreeNode n in base.Nodes) yield return (TreeListNode)n; }
        }

        public TreeListNode FocusedNode
        {
            get { return SelectedNode as TreeListNode; }
            set { SelectedNode = value; }
        }

        public event BeforeFocusNodeEventHandler BeforeFocusNode;

        public TreeListNode AppendNode(string text, TreeListNode parentNode, object tag)
        {
            if (parentNode != null) return parentNode.AddChild(text, tag);
            var node = new TreeListNode { Text = text, Tag = tag };
            base.Nodes.Add(node);
            return node;
        }

        public void DeleteNode(TreeListNode node) { node.Remove(); }

        public void ClearNodes() { base.Nodes.Clear(); }

        public TreeListHitInfo CalcHitInfo(Point pt) { return new TreeListHitInfo(GetNodeAt(pt) as TreeListNode); }

        protected override void OnBeforeSelect(TreeViewCancelEventArgs e)
        {
            var args = new BeforeFocusNodeEventArgs(FocusedNode, e.Node as TreeListNode);
            if (BeforeFocusNode != null) BeforeFocusNode(this, args);
            e.Cancel = !args.CanFocus;
            base.OnBeforeSelect(e);
        }
    }
}
