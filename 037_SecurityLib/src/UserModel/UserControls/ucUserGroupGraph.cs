/*
 * Shows users and groups as a tree built on UCGraph and keeps a CUserManager in step with edits
 * made in the tree. Attach binds the manager and reloads the tree. After that, root nodes come
 * from the manager's top-level members and saving goes through the manager. Dropping a user or
 * group on a group node adds it as a member. Moving a node also removes it from its old group.
 * Focus changes raise cancelable selection events so that the host can veto them.
 */
using Seer.BaseLibCS.Graph;
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.XtraTreeList.Nodes;
using System.Drawing;
using DevExpress.XtraTreeList;
using UserModel.Client;

namespace UserModel.UserControls
{
  public partial class UCUserGraph : Seer.BaseLibCS.Graph.UCGraph
  {
    public UCUserGraph()
    {
      // InitializeComponent has to run first, because it creates imageList_adObjects, which is
      // assigned as the state image list below.
      InitializeComponent();
      CreateControl();

      DisplayName = "Users and Groups";
      GraphViewOptions.ShowIcons = true;
      GraphTreeList.StateImageList = imageList_adObjects;
    }

    #region Public Properties and Methods

    public void Attach( CUserManager userManager )
    {
      m_userManager = userManager;

      // Reload rebuilds the tree through GetRootNodesToLoad, so calling Attach again with another
      // manager replaces the whole tree.
      Reload();
    }

    #endregion //Public Properties and Methods

    #region Protected Methods

    protected override List<IDirectedGraphNode> GetRootNodesToLoad()
    {
      if( m_userManager != null )
      {
        return m_userManager.TopLevelMembers;
      }
      else
      {
        return new List<IDirectedGraphNode>();
      }
    }

    protected override void SaveGraph()
    {
      if( m_userManager != null )
      {
        m_userManager.Save();
      }
      else
      {
        throw new InvalidOperationException( "Not associated with a user manager" );
      }
    }

    /// <summary>
    /// For a user U dragged from group A onto group B, U is added to B and then removed from A. A
    /// node for U then goes under B's node, and the old node is dropped. A null parentNode only
    /// removes U from A. The manager changes before the tree does, so an exception from the manager
    /// leaves the tree as it was.
    /// </summary>
    protected override void MoveNode( TreeListNode sourceNode,
      TreeListNode parentNode )
    {
      CUserGroupBase newParent = null;

      if( parentNode != null )
      {
        newParent = parentNode.Tag as CUserGroupBase;
      }

      CUserModelBase userObject = sourceNode.Tag as CUserModelBase;
      CUserGroupBase sourceParent = sourceNode.ParentNode.Tag as CUserGroupBase;
      if( userObject == null )
      {
        throw new Exception( "Source must be a user or user group" );
      }
      if( sourceParent == null )
      {
        throw new Exception( "Source must be part of a group" );
      }

      if( userObject is CUserBase )
      {
        if( newParent != null )
        {
          m_userManager.AddUserToGroup( userObject as CUserBase, newParent );
        }

        m_userManager.RemoveUserFromGroup( userObject as CUserBase, sourceParent );
      }
      else if( userObject is CUserGroupBase )
      {
        if( newParent != null )
        {
          m_userManager.AddGroupToGroup( userObject as CUserGroupBase, newParent );
        }

        m_userManager.RemoveGroupFromGroup( userObject as CUserGroupBase, sourceParent );
      }

      if( parentNode != null )
      {
        AddNodeToTree( userObject, parentNode );
      }
      RemoveNodeFromTree( sourceNode );
    }

    protected override void ExpandNodesIfNeeded()
    {
      //We don't do anything here, in a user graph, because we don't want to expand
      //the member groups of a user group by default!
    }

    protected override void HandleBeforeFocusNode( object sender,
      BeforeFocusNodeEventArgs e )
    {
      // Base handling runs first. Only nodes whose tag is a user or a group then raise
      // UserSelectionChanging or GroupSelectionChanging, and a cancel from any handler stops the
      // focus move. Other tags keep whatever CanFocus value the base left.
      base.HandleBeforeFocusNode( sender, e );

      if( e.Node == null )
      {
        return;
      }

      CUserModelBase userObj = e.Node.Tag as CUserModelBase;
      if( userObj != null )
      {
        bool userSelectionChangeCanceled = false;

        if( userObj is CUserBase )
        {
          UserModelSelectionEventArgs args = new UserModelSelectionEventArgs( userObj );

          UserSelectionChanging( this, args );
          userSelectionChangeCanceled = args.Cancel;
        }
        else if( userObj is CUserGroupBase )
        {
          UserModelSelectionEventArgs args = new UserModelSelectionEventArgs( userObj );

          GroupSelectionChanging( this, args );
          userSelectionChangeCanceled = args.Cancel;
        }

        e.CanFocus = !userSelectionChangeCanceled;
      }
    }

    protected override void HandleDragAround( object sender, DragEventArgs e )
    {
      // Copy is shown only over a node whose item accepts sub nodes; any other drag data is left
      // to the base class.
      if( e.Data.GetDataPresent( typeof( CUserGroupBase ) ) ||
        e.Data.GetDataPresent( typeof( CUserBase ) ) )
      {
        Point attemptedPoint = GraphTreeList.PointToClient( new Point( e.X, e.Y ) );
        TreeListNode parentNode = GraphTreeList.CalcHitInfo( attemptedPoint ).Node;

        if( parentNode != null )
        {
          IDirectedGraphNode parent = parentNode.Tag as IDirectedGraphNode;
          if( parent.CanAddSubNodes )
          {
            e.Effect = DragDropEffects.Copy;
          }
          else
          {
            e.Effect = DragDropEffects.None;
          }
        }
        else
        {
          e.Effect = DragDropEffects.None;
        }
      }
      else
      {
        base.HandleDragAround( sender, e );
      }
    }

    protected override void HandleDragDrop( object sender, DragEventArgs e )
    {
      CUserModelBase source = null;
      // Groups are checked before users, so data that offers both types is treated as a group.
      if( e.Data.GetDataPresent( typeof( CUserGroupBase ) ) )
      {
        source = e.Data.GetData( typeof( CUserGroupBase ) ) as CUserGroupBase;
      }
      else if( e.Data.GetDataPresent( typeof( CUserBase ) ) )
      {
        source = e.Data.GetData( typeof( CUserBase ) ) as CUserBase;
      }
      else
      {
        base.HandleDragDrop( sender, e );
        return;
      }

      Point attemptedPoint = GraphTreeList.PointToClient( new Point( e.X, e.Y ) );
      TreeListNode destParentNode = GraphTreeList.CalcHitInfo( attemptedPoint ).Node;
      CUserGroupBase destParent = destParentNode?.Tag as CUserGroupBase;

      // Unlike MoveNode, this only adds a membership and removes nothing. A drop outside any node,
      // or on a node that is not a group or does not accept sub nodes, does nothing.
      if( source != null && destParent != null && destParent.CanAddSubNodes )
      {
        if( source is CUserBase ) // we're in user mode
        {
          m_userManager.AddUserToGroup( source as CUserBase, destParent );

          AddNodeToTree( source, destParentNode );
        }
        else if( source is CUserGroupBase ) // we're in group mode
        {
          m_userManager.AddGroupToGroup( source as CUserGroupBase, destParent );

          AddNodeToTree( source, destParentNode );
        }
      }
    }

    #endregion //Protected Methods

    #region Public Events

    /// <summary>
    /// Starting each event with an empty handler means it can be raised without a null check when
    /// nobody subscribes.
    /// </summary>
    public event EventHandler<UserModelSelectionEventArgs> UserSelectionChanging = ( e, p ) => { };
    public event EventHandler<UserModelSelectionEventArgs> GroupSelectionChanging = ( e, p ) => { };

    #endregion //Public Events

    #region Private Members

    private CUserManager m_userManager;

    #endregion //Private Members

  }

  public class UserModelSelectionEventArgs : System.ComponentModel.CancelEventArgs
  {
    public UserModelSelectionEventArgs( CUserModelBase selectedObj )
    {
      m_selectedObj = selectedObj;
    }

    public CUserModelBase UserModelObject
    {
      get { return m_selectedObj; }
    }

    /// <summary>
    /// Once set to true it cannot go back to false, so when several handlers run, any single cancel
    /// wins. This property hides the inherited Cancel, so the rule holds only when the property is
    /// accessed through this type.
    /// </summary>
    public bool Cancel
    {
      get { return m_bCancelSelection; }
      set
      {
        if( m_bCancelSelection == false )
        {
          m_bCancelSelection = value;
        }
      }
    }
    private CUserModelBase m_selectedObj;

    private bool m_bCancelSelection;
  }
}
