namespace UserModel.UserControls
{
  partial class UCUserGraph
  {
    /// <summary> 
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose( bool disposing )
    {
      if( disposing && ( components != null ) )
      {
        components.Dispose();
      }
      base.Dispose( disposing );
    }

    #region Component Designer generated code

    /// <summary> 
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager( typeof( UCUserGraph ) );
      this.imageList_adObjects = new System.Windows.Forms.ImageList( this.components );
      this.SuspendLayout();
      // 
      // NameColumn
      // 
      this.NameColumn.OptionsColumn.AllowEdit = false;
      this.NameColumn.OptionsColumn.AllowMove = false;
      this.NameColumn.OptionsColumn.AllowMoveToCustomizationForm = false;
      this.NameColumn.OptionsColumn.AllowSize = false;
      this.NameColumn.OptionsColumn.AllowSort = false;
      this.NameColumn.OptionsColumn.ReadOnly = true;
      // 
      // IDColumn
      // 
      this.IDColumn.OptionsColumn.AllowEdit = false;
      this.IDColumn.OptionsColumn.AllowMove = false;
      this.IDColumn.OptionsColumn.AllowMoveToCustomizationForm = false;
      this.IDColumn.OptionsColumn.ReadOnly = true;
      // 
      // StateColumn
      // 
      this.StateColumn.AppearanceCell.Options.UseTextOptions = true;
      this.StateColumn.AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
      this.StateColumn.OptionsColumn.AllowEdit = false;
      // 
      // EnabledColumn
      // 
      this.EnabledColumn.OptionsColumn.FixedWidth = true;
      // 
      // imageList_adObjects
      // 
      this.imageList_adObjects.ImageStream = ( (System.Windows.Forms.ImageListStreamer)( resources.GetObject( "imageList_adObjects.ImageStream" ) ) );
      this.imageList_adObjects.TransparentColor = System.Drawing.Color.Transparent;
      this.imageList_adObjects.Images.SetKeyName( 0, "" );
      this.imageList_adObjects.Images.SetKeyName( 1, "" );
      this.imageList_adObjects.Images.SetKeyName( 2, "" );
      this.imageList_adObjects.Images.SetKeyName( 3, "" );
      this.imageList_adObjects.Images.SetKeyName( 4, "" );
      this.imageList_adObjects.Images.SetKeyName( 5, "" );
      this.imageList_adObjects.Images.SetKeyName( 6, "" );
      this.imageList_adObjects.Images.SetKeyName( 7, "" );
      this.imageList_adObjects.Images.SetKeyName( 8, "" );
      this.imageList_adObjects.Images.SetKeyName( 9, "" );
      this.imageList_adObjects.Images.SetKeyName( 10, "" );
      this.imageList_adObjects.Images.SetKeyName( 11, "" );
      // 
      // UCUserGraph
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Name = "UCUserGraph";
      this.ResumeLayout( false );
    }

    #endregion

    public System.Windows.Forms.ImageList imageList_adObjects;
  }
}
