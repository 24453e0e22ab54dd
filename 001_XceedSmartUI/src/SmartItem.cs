/*
 * SmartItem is the abstract base Component for the items hosted in a SmartItemCollection inside a
 * SmartControl. Derived classes supply PaintForeground and CalculateSize, and can supply a layout
 * for child items and a virtual control, through factory methods that run once during
 * construction. Most appearance values (Font, ForeColor, Cursor, ImageList, enabled and visible
 * state) fall back along the chain ContainingCollection, ParentItem, ParentSmartControl,
 * RootSmartControl. Internal Invoke* methods are the entry points the owning control calls; most
 * only pass to the protected virtual On* raisers when the item is enabled or the control is in
 * smart design mode. Size flows one way: CalcNewSize measures, and the layout reports Bounds by
 * index.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Design;
using System.Drawing.Text;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;

using Xceed.SmartUI;
using Xceed.SmartUI.Attributes;
using Xceed.SmartUI.UIStyle;
using Xceed.SmartUI.VirtualControls;

namespace Xceed.SmartUI
{
  /// <summary>
  /// The designer and converter types are given as assembly-qualified strings, so the type is
  /// resolved only when design-time tooling asks for it.
  /// </summary>
  [System.ComponentModel.DefaultProperty( "Text" ), DefaultEvent( "Click" ), DesignTimeVisible(false), TypeConverter( "Xceed.SmartUI.Design.SmartItemTypeConverter, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6"),
  Designer( "Xceed.SmartUI.Design.SmartItemDesigner, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6" ),
  Description( "Represents any SmartItem and exposes properties and methods that allow their manipulation." ),
  DesignerCategory( "" ), ToolboxItem( false ) ]
  public abstract class SmartItem : Component
  {
    /// <summary>
    /// Identity-only keys into the sparse m_properties table; values that are rarely set are kept
    /// there instead of in dedicated fields.
    /// </summary>
    private static readonly object ItemsImageListPropertyKey = new object();
    private static readonly object CursorPropertyKey = new object();

    /// <summary>
    /// DefaultText is virtual, so a derived override runs here before the derived constructor body;
    /// it must not rely on fields that body assigns. A null DefaultText leaves the field
    /// initializer's empty string.
    /// </summary>
    protected SmartItem()
    {
      if( this.DefaultText != null )
      {
        m_text = this.DefaultText;
      }

      this.DoInitialize();
    }

    /// <summary>
    /// The text is stored as given, bypassing the Text setter, so no TextChanged, no refresh and no
    /// size calculation happen; a null argument is only turned into an empty string later by the
    /// Text getter.
    /// </summary>
    protected SmartItem( string text )
    {
      m_text = text;
      this.DoInitialize();
    }

    /// <summary>
    /// Both values go straight into the fields, so the -1 lower bound that the ImageIndex setter
    /// enforces is not applied here and no change events are raised.
    /// </summary>
    protected SmartItem( string text, int imageIndex )
    {
      m_imageIndex = imageIndex;
      m_text = text;
      this.DoInitialize();
    }

    /// <summary>
    /// Same as the default constructor, but also seeds the image index without going through the
    /// ImageIndex setter.
    /// </summary>
    protected SmartItem( int imageIndex )
    {
      if( this.DefaultText != null )
      {
        m_text = this.DefaultText;
      }

      m_imageIndex = imageIndex;
      this.DoInitialize();
    }

    /// <summary>
    /// Shared tail of every constructor. Its order matters: the child collection must exist before
    /// a layout can be assigned to it, and the virtual control is bound back to this item before
    /// anything else can reach it.
    /// </summary>
    private void DoInitialize()
    {
      // Runs on every construction, before any state is built, so a failing check stops the item
      // before it has a child collection.
      Xceed.SmartUI.Licenser.CheckLicense( this, typeof( Xceed.SmartUI.SmartItem ) );

      // Every item gets its own child collection, even item types that never show children; Items
      // is therefore never null after construction.
      m_smartItems = new SmartItemCollection( this );

      // CreateVirtualControl is a virtual call from the base constructor, so the override runs
      // before the derived constructor body. The result is fixed for the item's lifetime, which
      // SetItemsCollection relies on when it subscribes to scroll events.
      m_virtualControl = this.CreateVirtualControl();

      if( m_virtualControl != null )
        m_virtualControl.SetSmartItem( this );

      // A null layout from CreateDefaultLayout leaves whatever layout the new collection already
      // has.
      SmartLayout layout = this.CreateDefaultLayout();
      if( layout != null )
        m_smartItems.Layout = layout;

      // These fields are copied from the virtual defaults so that ShouldSerializeFitHeightToLayout
      // and ShouldSerializeFitWidthToLayout start out false.
      m_fitHeightToLayout = this.DefaultFitHeightToLayout;
      m_fitWidthToLayout = this.DefaultFitWidthToLayout;
    }

    /// <summary>
    /// Draws the item itself. DoPaint calls it first, before the virtual control is drawn and
    /// before the Paint event, so handlers paint on top of it.
    /// </summary>
    protected abstract void PaintForeground( SmartItemPaintEventArgs e );

    /// <summary>
    /// Reached through InvokePaintItemsBackground; by default it lets the child collection paint
    /// its own background.
    /// </summary>
    protected virtual void PaintItemsBackground( SmartPaintEventArgs e )
    {
      this.Items.PaintItemsBackground( e );
    }

    /// <summary>
    /// Called only from CalcNewSize, with the hover font when the mouse is over the item and a
    /// StringFormat whose HotkeyPrefix follows UseMnemonic. The returned size does not yet include
    /// the design-time padding that CalcNewSize adds.
    /// </summary>
    protected abstract Size CalculateSize( Graphics graphics, System.Drawing.Font font, StringFormat format );

    /// <summary>
    /// Returns defaultValue when the table has not been created, when the key is absent, or when
    /// the stored value is null. SetPropertyValue never stores null, so only an explicit value
    /// overrides the default.
    /// </summary>
    protected object GetPropertyValue( object key, object defaultValue )
    {
      if( m_properties != null && m_properties.ContainsKey( key ) && m_properties[ key ] != null )
        return m_properties[ key ];
      else
        return defaultValue;
    }

    /// <summary>
    /// The table is created on first write. A null value removes the key instead of being stored,
    /// which lets GetPropertyValue treat "absent" and "reset" the same way.
    /// </summary>
    protected void SetPropertyValue( object key, object value )
    {
      if( m_properties == null )
        m_properties = new Hashtable();

      if( m_properties.ContainsKey( key ) )
      {
        if( value != null )
          m_properties[ key ] = value;
        else
          m_properties.Remove( key );
      }
      else
      {
        if( value != null )
          m_properties.Add( key, value );
      }
    }

    /// <summary>
    /// Design-surface overlay drawn over an item. A hidden item gets a white wash at 70% of the
    /// current opacity; the opacity is then divided back by the same factor so later painting sees
    /// the original value again.
    /// </summary>
    internal void InvokeDrawAdornments( SmartItemPaintEventArgs e )
    {
      if( !this.Visible )
      {
        e.SmartPaint.Opacity = 0.7 * e.SmartPaint.Opacity;
        e.SmartPaint.FillRectangle( Color.White, e.Bounds );
        e.SmartPaint.Opacity = e.SmartPaint.Opacity / 0.7;
      }

      // Red marks the item selected in the designer and yellow marks a click-here placeholder;
      // selection takes precedence when both apply.
      Color c = Color.Empty;

      if( m_isDesignTimeSelected )
        c = Color.Red;
      else if( m_clickHereItem )
        c = Color.Yellow;

      if( c != Color.Empty )
      {
        // Frame rectangles are built from the bounds size with the origin at 0,0. For bounds of
        // 100 x 21: top strip (0,0,100,2); bottom strip (1,19,99,2), since 21 % 2 = 1; left strip
        // (0,2,2,19); right strip (98,0,2,21); divider (85,1,2,20). The drop-down arrow is then
        // drawn at (90, 9).
        e.SmartPaint.FillShadeRectangle( new Rectangle( 0, 0, e.Bounds.Width, 2 ), Color.Black, c );
        e.SmartPaint.FillShadeRectangle( new Rectangle( e.Bounds.Height % 2, e.Bounds.Height - 2, e.Bounds.Width - e.Bounds.Height % 2, 2 ), Color.Black, c );
        e.SmartPaint.FillShadeRectangle( new Rectangle( 0, 2, 2, e.Bounds.Height - 2 ), Color.Black, c );
        e.SmartPaint.FillShadeRectangle( new Rectangle( e.Bounds.Width - 2, ( e.Bounds.Width % 2 ), 2, e.Bounds.Height - e.Bounds.Width % 2 ), Color.Black, c );
        e.SmartPaint.FillShadeRectangle( new Rectangle( e.Bounds.Width - 15, ( e.Bounds.Width % 2 ) + 1, 2, e.Bounds.Height - ( e.Bounds.Width % 2 ) - 1 ), Color.Black, c );

        // Bitmap(Type, string) loads the icon as a manifest resource scoped to SmartControl's
        // namespace and assembly; it is loaded and disposed again on every adornment paint.
        using( Bitmap dropdownBitmap = new System.Drawing.Bitmap( typeof( SmartControl ), "DropDownArrow.ico" ) )
        {
          if( dropdownBitmap != null )
            e.SmartPaint.DrawBitmap( dropdownBitmap, e.Bounds.Width - 10, e.Bounds.Height / 2 - 1 );
        }
      }


      // The click-here placeholder is washed at 35% of the current opacity, then the opacity is
      // restored by division, as for hidden items.
      if( m_clickHereItem )
      {
        e.SmartPaint.Opacity = 0.35 * e.SmartPaint.Opacity;
        e.SmartPaint.FillRectangle( Color.White, e.Bounds );
        e.SmartPaint.Opacity = e.SmartPaint.Opacity / 0.35;
      }
    }

    /// <summary>
    /// Image index fields use -1 for "no image", and the setters reject anything below that. Null
    /// fonts and Color.Empty colours mean "inherit from the parent control".
    /// </summary>
    private bool m_fitHeightToLayout = false;
    private bool m_fitWidthToLayout = false;
    private int m_overImageIndex = -1;
    private int m_downImageIndex = -1;
    private int m_disabledImageIndex = -1;
    private int m_imageIndex = -1;
    private string m_toolTipText = string.Empty;
    private bool m_visible = true;
    private Color m_foreColor = Color.Empty;
    private Color m_overForeColor = Color.Empty;
    private bool m_enabled = true;
    private bool m_useMnemonic = true;
    private object m_tag = null;
    private System.Drawing.Font m_font = null;
    private System.Drawing.Font m_overFont = null;

    private VirtualControl m_virtualControl = null;

    private System.Drawing.Image m_image = null;

    /// <summary>
    /// Reads ActiveInDesignerAttribute from the runtime type on every call; without the attribute
    /// the result is false. HasMouseOver and HasMouseDown use it, so in the designer only types
    /// that opt in show hover and pressed states.
    /// </summary>
    internal bool ActiveInDesigner
    {
      get
      {
        ActiveInDesignerAttribute activeInDesignerAttribute = ( ActiveInDesignerAttribute )Attribute.GetCustomAttribute( this.GetType(), typeof( ActiveInDesignerAttribute ) );

        if( activeInDesignerAttribute == null )
          return false;

        return activeInDesignerAttribute.ActiveInDesigner;
      }
    }

    /// <summary>
    /// True exactly when the runtime type carries a DropDownAttribute naming a form type; HitTest
    /// and ShowItems branch on the same test.
    /// </summary>
    [Browsable( false )]
    public bool HasDropDown
    {
      get
      {
        return ( this.DropDownFormType != null );
      }
    }

    /// <summary>
    /// Attribute-driven like ActiveInDesigner; an item type without InternalSmartItemAttribute is
    /// not internal.
    /// </summary>
    internal bool IsInternal
    {
      get
      {
        InternalSmartItemAttribute internalSmartItemAttribute = ( InternalSmartItemAttribute )Attribute.GetCustomAttribute( this.GetType(), typeof( InternalSmartItemAttribute ) );

        if( internalSmartItemAttribute == null )
          return false;

        return internalSmartItemAttribute.IsInternal;
      }
    }

    /// <summary>
    /// While the item is a click-here placeholder or is selected in the designer, the size is
    /// raised to at least 15 x 10, so an empty item stays clickable. A measured 0 x 0 reports 15 x
    /// 10; 40 x 20 is returned unchanged.
    /// </summary>
    [Browsable( false )]
    public Size IdealSize
    {
      get
      {
        if( m_clickHereItem || m_isDesignTimeSelected )
          return new Size( Math.Max( m_idealSize.Width, 15 ), Math.Max( m_idealSize.Height, 10 ) );

        return m_idealSize;
      }
    }

    /// <summary>
    /// The first entry of PreferredSmartItemTypes, or null when the array is null or empty.
    /// </summary>
    internal System.Type DefaultSmartItemType
    {
      get
      {
        if( this.PreferredSmartItemTypes != null && this.PreferredSmartItemTypes.Length > 0 )
          return this.PreferredSmartItemTypes[ 0 ];

        return null;
      }
    }

    /// <summary>
    /// Read from the attribute on each call; null means the item has no drop-down form.
    /// </summary>
    internal System.Type DropDownFormType
    {
      get
      {
        DropDownAttribute dropDownAttribute = ( DropDownAttribute )Attribute.GetCustomAttribute( this.GetType(), typeof( DropDownAttribute ) );

        if( dropDownAttribute == null )
          return null;

        return dropDownAttribute.Type;
      }
    }

    /// <summary>
    /// Without a DropDownAttribute this defaults to true, which is the opposite of LockDropDown's
    /// default.
    /// </summary>
    internal bool CloseDropDownOnMouseDown
    {
      get
      {
        DropDownAttribute dropDownAttribute = ( DropDownAttribute )Attribute.GetCustomAttribute( this.GetType(), typeof( DropDownAttribute ) );

        if( dropDownAttribute == null )
          return true;

        return dropDownAttribute.CloseDropDownOnParentMouseDown;
      }
    }

    /// <summary>
    /// Defaults to false when the type has no DropDownAttribute.
    /// </summary>
    internal bool LockDropDown
    {
      get
      {
        DropDownAttribute dropDownAttribute = ( DropDownAttribute )Attribute.GetCustomAttribute( this.GetType(), typeof( DropDownAttribute ) );

        if( dropDownAttribute == null )
          return false;

        return dropDownAttribute.LockDropDown;
      }
    }

    /// <summary>
    /// True when this item or any descendant is selected in the designer. The recursion stops at
    /// the first hit, so the cost depends on where the selected item sits.
    /// </summary>
    internal bool IsDesignTimeSelected
    {
      get
      {
        bool found = m_isDesignTimeSelected;

        if( !found )
        {
          foreach( SmartItem si in this.Items )
          {
            found = si.IsDesignTimeSelected;

            if( found )
              break;
          }
        }

        return found;
      }
    }

    /// <summary>
    /// Keeps two collection flags in step. This item's own Items collection stays in smart design
    /// mode while this item or any direct child is selected, and the containing collection stays in
    /// that mode while the parent item or any sibling is selected. Selecting first calls
    /// EnsureVisible, which throws InvalidOperationException for an item with no containing
    /// collection or parent control; by then the flag has already been stored.
    /// </summary>
    internal bool DesignTimeSelected
    {
      get
      {
        return m_isDesignTimeSelected;
      }
      set
      {
        if( m_isDesignTimeSelected != value )
        {
          m_isDesignTimeSelected = value;

          if( m_isDesignTimeSelected )
            this.EnsureVisible();

          if( m_isDesignTimeSelected )
            this.Items.SmartDesignMode = true;
          else
          {
            bool found = false;

            foreach( SmartItem si in this.Items )
            {
              if( si.DesignTimeSelected )
              {
                found = true;
                break;
              }
            }

            this.Items.SmartDesignMode = found;
          }

          // Items at the top level have no ParentItem, so the containing collection's mode is
          // changed only from this nested branch.
          if( this.ParentItem != null )
          {
            if( this.ParentItem.DesignTimeSelected )
            {
              this.ContainingCollection.SmartDesignMode = true;
            }
            else
            {
              bool found = false;

              foreach( SmartItem si in this.ContainingCollection )
              {
                if( si.DesignTimeSelected )
                {
                  found = true;
                  break;
                }
              }

              this.ContainingCollection.SmartDesignMode = found;
            }
          }

          this.Refresh();
        }
      }
    }

    /// <summary>
    /// Hover needs all of these: the item is effectively enabled, it is attached to a collection,
    /// the root control reports it as the mouse-over item, and, in design mode, the type is marked
    /// ActiveInDesigner.
    /// </summary>
    [Browsable( false )]
    public bool HasMouseOver
    {
      get
      {
        SmartControl control = this.RootSmartControl;

        return ( this.IsEnabled && control != null && m_containingCollection != null &&
          control.GetMouseOverSmartItem() == this && ( !control.DesignModeInternal || this.ActiveInDesigner ) );
      }
    }

    /// <summary>
    /// An item counts as open when its containing collection names it as the dropped-down item; a
    /// detached item is never open.
    /// </summary>
    protected internal bool IsDropDownOpen
    {
      get
      {
        return ( m_containingCollection != null &&
          ( m_containingCollection.DroppedDownItem == this ) );
      }

    }


    /// <summary>
    /// Unlike HasMouseOver, the pressed item is taken from the parent control, which for nested
    /// items may be a sub control, while the design-mode check still uses the root control.
    /// </summary>
    protected internal bool HasMouseDown
    {
      get
      {
        return ( this.IsEnabled && this.RootSmartControl != null && m_containingCollection != null &&
          this.ParentSmartControl != null && this.ParentSmartControl.DownSmartItemInternal == this && ( !this.RootSmartControl.DesignModeInternal || this.ActiveInDesigner ) );
      }

    }

    /// <summary>
    /// The base version ignores the point: an item that has a drop-down form reports DropDown over
    /// its whole area, and every other item reports Inside. Derived classes override this to split
    /// the item into sections.
    /// </summary>
    public virtual SmartItemSection HitTest( Point point )
    {
      if( this.DropDownFormType != null )
      {
        return SmartItemSection.DropDown;
      }
      else
      {
        return SmartItemSection.Inside;
      }
    }

    /// <summary>
    /// Converts the current cursor position into the parent control's client coordinates and
    /// hit-tests there. It throws when the item has no parent control, instead of returning a
    /// section.
    /// </summary>
    public SmartItemSection HitTest()
    {
      if( this.ParentSmartControl == null )
        throw new InvalidOperationException( "An attempt was made to perform a hit test on a SmartItem that does not have a parent SmartControl." );

      return this.HitTest( this.ParentSmartControl.PointToClient( Cursor.Position ) );
    }

    /// <summary>
    /// Null by default; DefaultSmartItemType takes the first entry when a derived class supplies
    /// some.
    /// </summary>
    protected internal virtual System.Type[] PreferredSmartItemTypes
    {
      get
      {
        return null;
      }
    }

    /// <summary>
    /// Null by default, meaning no child types are excluded at this level.
    /// </summary>
    protected virtual System.Type[] ExcludedSmartItemTypes
    {
      get
      {
        return null;
      }
    }

    #region IndexChanged Event

    /// <summary>
    /// Every On* raiser in this class follows this pattern: it raises the event only when a handler
    /// is attached. An override that does not call the base method suppresses the event for all
    /// subscribers.
    /// </summary>
    protected virtual void OnIndexChanged( System.EventArgs e )
    {
      if( this.IndexChanged != null )
        this.IndexChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Index property is changed." )]

    public event System.EventHandler IndexChanged;

    #endregion IndexChanged Event



    #region KeyChanged event

    protected virtual void OnKeyChanged( System.EventArgs e )
    {
      if( this.KeyChanged != null )
        this.KeyChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Key property is changed." )]

    public event System.EventHandler KeyChanged;

    #endregion KeyChanged event

    #region SelectedChanged Event

    protected virtual void OnSelectedChanged( System.EventArgs e )
    {
      if( this.SelectedChanged != null )
        this.SelectedChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Selected property is changed." )]

    public event System.EventHandler SelectedChanged;

    #endregion SelectedChanged Event

    #region TagChanged event

    protected virtual void OnTagChanged( System.EventArgs e )
    {
      if( this.TagChanged != null )
        this.TagChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Tag property is changed." )]

    public event System.EventHandler TagChanged;

    #endregion TagChanged event

    #region AddedToCollection Event

    protected virtual void OnAddedToCollection( System.EventArgs e )
    {
      if( this.AddedToCollection != null )
        this.AddedToCollection( this, e );
    }

    [
Category( "Action" ),
Browsable( true ),
Description( "Raised when a new child SmartItem is added to the SmartItem's Items collection." )]
    public event System.EventHandler AddedToCollection;

    #endregion AddedToCollection Event

    #region MouseDown event

    /// <summary>
    /// Not gated on IsEnabled or SmartDesignMode, unlike click, key and hover, so MouseDown reaches
    /// disabled items too.
    /// </summary>
    internal void InvokeOnMouseDown( MouseEventArgs e )
    {
      this.OnMouseDown( e );
    }

    protected virtual void OnMouseDown( MouseEventArgs e )
    {
      if( this.MouseDown != null )
        this.MouseDown( this, e );
    }

    [
Category( "Mouse" ),
Browsable( true ),
Description( "Raised when the mouse pointer is over the SmartItem and a mouse button is pressed." )]

    public event MouseEventHandler MouseDown;

    #endregion MouseDown event

    #region MouseUp event

    internal void InvokeOnMouseUp( MouseEventArgs e )
    {
      this.OnMouseUp( e );
    }

    protected virtual void OnMouseUp( MouseEventArgs e )
    {
      if( this.MouseUp != null )
        this.MouseUp( this, e );
    }

    [
Category( "Mouse" ),
Browsable( true ),
Description( "Raised when the mouse pointer is over the SmartItem and a mouse button is released." )]

    public event MouseEventHandler MouseUp;

    #endregion MouseUp event

    #region MouseMove event

    protected virtual void OnMouseMove( MouseEventArgs e )
    {
      if( this.MouseMove != null )
        this.MouseMove( this, e );
    }

    [
Category( "Mouse" ),
Browsable( true ),
Description( "Raised when the mouse pointer is moved over the SmartItem." )]

    public event MouseEventHandler MouseMove;

    #endregion MouseMove event

    #region Click event

    /// <summary>
    /// Disabled items raise Click only while the parent control is in smart design mode, so the
    /// designer can still act on them.
    /// </summary>
    internal void InvokeOnClick( SmartItemClickEventArgs e )
    {
      if( this.IsEnabled || this.SmartDesignMode )
        this.OnClick( e );
    }

    protected virtual void OnClick( SmartItemClickEventArgs e )
    {
      if( this.Click != null )
        this.Click( this, e );
    }

    [
Category( "Action" ),
Browsable( true ),
Description( "Raised when the SmartItem is clicked." )]

    public event SmartItemClickEventHandler Click;

    #endregion Click event

    #region OpeningDropDown event

    protected virtual void OnOpeningDropDown( System.EventArgs e )
    {
      if( this.OpeningDropDown != null )
        this.OpeningDropDown( this, e );
    }

    [
Category( "Action" ),
Browsable( true ),
Description( "Raised when a SmartItem's dropdown is opened." )]

    public event EventHandler OpeningDropDown;

    #endregion OpeningDropDown event

    #region DropDownClosed event

    protected virtual void OnDropDownClosed( System.EventArgs e )
    {
      if( this.DropDownClosed != null )
        this.DropDownClosed( this, e );
    }

    [
Category( "Action" ),
Browsable( true ),
Description( "Raised when a SmartItem's dropdown is closed." )]

    public event System.EventHandler DropDownClosed;

    #endregion DropDownClosed event

    #region DoubleClick event

    internal void InvokeOnDoubleClick()
    {
      this.OnDoubleClick( System.EventArgs.Empty );
    }

    protected virtual void OnDoubleClick( System.EventArgs e )
    {
      if( this.DoubleClick != null )
        this.DoubleClick( this, e );
    }

    [
Category( "Action" ),
Browsable( true ),
Description( "Raised when the SmartItem is double-clicked." )]

    public event System.EventHandler DoubleClick;

    #endregion DoubleClick event

    #region MouseHover event

    protected virtual void OnMouseHover( System.EventArgs e )
    {
      if( this.MouseHover != null )
        this.MouseHover( this, e );
    }


    [
Category( "Mouse" ),
Browsable( true ),
Description( "Raised when the mouse pointer hovers over the SmartItem." )]

    public event System.EventHandler MouseHover;

    #endregion MouseHover event

    #region MouseEnter event

    protected virtual void OnMouseEnter( System.EventArgs e )
    {
      if( this.MouseEnter != null )
        this.MouseEnter( this, e );
    }

    [
Category( "Mouse" ),
Browsable( true ),
Description( "Raised when the mouse pointer enters the SmartItem." )]

    public event System.EventHandler MouseEnter;

    #endregion MouseEnter event

    #region MouseLeave event

    protected virtual void OnMouseLeave( System.EventArgs e )
    {
      if( this.MouseLeave != null )
        this.MouseLeave( this, e );
    }

    [
Category( "Mouse" ),
Browsable( true ),
Description( "Raised when the mouse pointer leaves the SmartItem." )]

    public event System.EventHandler MouseLeave;

    #endregion MouseLeave event

    #region Paint event

    /// <summary>
    /// Fixed paint order: the derived foreground, then the virtual control's drawing when it is in
    /// virtual state, then Paint handlers, which therefore draw last.
    /// </summary>
    internal void DoPaint( SmartItemPaintEventArgs e )
    {
      this.PaintForeground( e );

      if( m_virtualControl != null && m_virtualControl.IsVirtual )
        m_virtualControl.InvokeDrawVirtualControl( e );

      if( this.Paint != null )
        this.Paint( this, e );
    }

    internal void InvokePaintItemsBackground( SmartPaintEventArgs e )
    {
      this.PaintItemsBackground( e );
    }

    [
Category( "Appearance" ),
Browsable( true ),
Description( "Raised when the SmartItem is painted." )]
    public event SmartItemPaintEventHandler Paint;

    #endregion Paint event

    #region KeyDown event

    /// <summary>
    /// The same gate as Click: a disabled item reacts to keys only while the parent control is in
    /// smart design mode.
    /// </summary>
    internal void InvokeKeyDown( KeyEventArgs e )
    {
      if( this.IsEnabled || this.SmartDesignMode )
        this.OnKeyDown( e );
    }

    protected virtual void OnKeyDown( KeyEventArgs e )
    {
      if( this.KeyDown != null )
        this.KeyDown( this, e );
    }

    [
Category( "Key" ),
Browsable( true ),
Description( "Raised when a key is pressed while the SmartItem has focus." )]

    public event System.Windows.Forms.KeyEventHandler KeyDown;
    #endregion KeyDown event

    #region KeyPress event

    internal void InvokeKeyPress( KeyPressEventArgs e )
    {
      if( this.IsEnabled || this.SmartDesignMode )
        this.OnKeyPress( e );
    }

    protected virtual void OnKeyPress( KeyPressEventArgs e )
    {
      if( this.KeyPress != null )
        this.KeyPress( this, e );
    }

    [
Category( "Key" ),
Browsable( true ),
Description( "Raised when a key is pressed while the SmartItem has focus." )]

    public event System.Windows.Forms.KeyPressEventHandler KeyPress;

    #endregion KeyPress event

    #region KeyUp event

    internal void InvokeKeyUp( KeyEventArgs e )
    {
      if( this.IsEnabled || this.SmartDesignMode )
        this.OnKeyUp( e );
    }

    protected virtual void OnKeyUp( KeyEventArgs e )
    {
      if( this.KeyUp != null )
        this.KeyUp( this, e );
    }

    [
Category( "Key" ),
Browsable( true ),
Description( "Raised when a key is released while the SmartItem has focus." )]

    public event System.Windows.Forms.KeyEventHandler KeyUp;

    #endregion KeyUp event
    #region ControlCharacter event

    /// <summary>
    /// Internal entry to ProcessMnemonic, which derived classes can override.
    /// </summary>
    internal void InvokeMnemonic()
    {
      this.ProcessMnemonic();
    }

    #endregion

    /// <summary>
    /// The control that owns the containing collection. For a child shown in a drop-down this can
    /// be a sub control rather than the top-level one, which is why RootSmartControl exists
    /// separately.
    /// </summary>
    [Browsable( false )]
    public SmartControl ParentSmartControl
    {
      get
      {
        if( m_containingCollection != null )
          return m_containingCollection.SmartControl;

        return null;
      }
    }

    /// <summary>
    /// Walks up the ParentItem chain recursively and takes the highest control found; when no
    /// ancestor reaches one, it falls back to this item's own parent control.
    /// </summary>
    [Browsable( false )]
    public SmartControl RootSmartControl
    {
      get
      {
        if( this.ParentItem != null && this.ParentItem.RootSmartControl != null )
          return this.ParentItem.RootSmartControl;

        return this.ParentSmartControl;
      }
    }

    /// <summary>
    /// Builds the control that shows this item's children, replacing any earlier one in
    /// m_subSmartControl. Updates stay locked while the image list, opacity and font are copied
    /// over. In smart design mode, unless this item is itself a click-here placeholder, entries
    /// that are neither click-here items nor sited components are removed. The loop runs backwards
    /// so that RemoveAt does not shift indices that are still to be visited.
    /// </summary>
    internal SmartControl CreateSubSmartControl()
    {
      if( m_smartItems == null )
        throw new Xceed.SmartUI.SmartUIInternalException( "Cannot create a sub SmartControl if Items is null." );

      m_subSmartControl = new SubSmartControl( this );
      m_subSmartControl.LockUpdate = true;

      m_subSmartControl.Items.SmartControl = m_subSmartControl;

      // The image list comes from the parent control, while opacity and font come from the root
      // control.
      m_subSmartControl.ItemsImageList = ( this.ParentSmartControl != null ) ? this.ParentSmartControl.ItemsImageList : null;

      if( this.RootSmartControl != null )
      {
        m_subSmartControl.Opacity = this.RootSmartControl.Opacity;
        m_subSmartControl.Font = this.RootSmartControl.Font;

        if( this.RootSmartControl.SmartDesignMode && !m_clickHereItem )
        {
          m_subSmartControl.SetSmartDesignMode( true );

          for( int i = m_subSmartControl.Items.Count - 1; i >= 0; i-- )
          {
            SmartItem current = m_subSmartControl.Items[ i ];
            if( !current.ClickHereItem && current.Site == null )
              m_subSmartControl.Items.RemoveAt( i );
          }
        }
      }

      m_subSmartControl.LockUpdate = false;

      return m_subSmartControl;
    }

    /// <summary>
    /// Measures with a Graphics made from a 1 x 1 bitmap, so it works even when no control is on
    /// screen; both objects are disposed afterwards.
    /// </summary>
    public void CalculateIdealSize()
    {
      using( Bitmap b = new Bitmap( 1, 1 ) )
      {
        using( Graphics g = Graphics.FromImage( b ) )
        {
          this.CalcNewSize( g );
        }
      }
    }
    /// <summary>
    /// Recomputes m_idealSize. The hover font is used while the mouse is over the item, so the size
    /// can change between hover and rest. Nothing happens for a detached item or a null font. The
    /// layout is told only when the size actually changes.
    /// </summary>
    internal void CalcNewSize( Graphics g )
    {
      System.Drawing.Font font = null;

      if( this.HasMouseOver )
        font = this.OverFont;
      else
        font = this.Font;

      if( m_containingCollection != null && font != null )
      {
        Size size = Size.Empty;

        using( StringFormat stringFormat = new StringFormat() )
        {
          if( this.UseMnemonic )
          {
            stringFormat.HotkeyPrefix = HotkeyPrefix.Show;
          }
          else
          {
            stringFormat.HotkeyPrefix = HotkeyPrefix.None;
          }

          size = this.CalculateSize( g, font, stringFormat );
        }

        // Adds the same 13 pixels that ContainerSize subtracts, and a minimum height of 10. A
        // measured 40 x 8 on a selected item becomes 53 x 10.
        if( m_clickHereItem || m_isDesignTimeSelected )
        {
          size.Width += 13;

          if( size.Height < 10 )
            size.Height = 10;
        }

        if( m_idealSize != size )
        {
          m_idealSize = size;

          if( m_containingCollection.Layout != null )
            m_containingCollection.Layout.SmartItemResized( this );
        }
      }
    }


    /// <summary>
    /// A point becomes an empty-size rectangle, so the drop-down is anchored at the point with no
    /// anchor area.
    /// </summary>
    internal void OpenDropDown( Control control, Point point )
    {
      this.OpenDropDown( control, new Rectangle( point, Size.Empty ) );
    }

    /// <summary>
    /// Converts the location to screen coordinates only when a control is given; without one the
    /// location is taken to be in screen coordinates already. A detached item does nothing.
    /// </summary>
    internal void OpenDropDown( Control control, Rectangle dropdownBounds )
    {
      Point point = dropdownBounds.Location;

      if( control != null )
        point = control.PointToScreen( point );

      if( this.ParentSmartControl != null )
        this.ParentSmartControl.DoDropDown( this, new Rectangle( point, dropdownBounds.Size ) );
    }

    /// <summary>
    /// Marks this item as the dropped-down item of its parent control's root collection; nothing
    /// happens without a parent control.
    /// </summary>
    public void OpenDropDown()
    {
      if( this.ParentSmartControl != null )
        this.ParentSmartControl.Items.DroppedDownItem = this;
    }

    /// <summary>
    /// With allLevels, the root control's dropped-down item is cleared, which closes the drop-down
    /// chain from the top. Otherwise the parent's drop-down is cleared only when this item is the
    /// one it shows, so calling this on an item that is not open changes nothing.
    /// </summary>
    public void CloseDropDown( bool allLevels )
    {
      SmartControl root = this.RootSmartControl;

      if( root == null || m_containingCollection == null )
        return;

      if( allLevels )
      {
        if( root.Items.DroppedDownItem != null )
          root.Items.DroppedDownItem = null;
      }
      else if( this.ParentSmartControl != null && this.ParentSmartControl.Items.DroppedDownItem == this )
      {
        this.ParentSmartControl.Items.DroppedDownItem = null;
      }
    }

    public void CloseDropDown()
    {
      this.CloseDropDown( false );
    }

    internal void InvokeDropDownClosed()
    {
      this.OnDropDownClosed( System.EventArgs.Empty );
    }

    internal void InvokeOpeningDropDown()
    {
      this.OnOpeningDropDown( System.EventArgs.Empty );
    }


    /// <summary>
    /// Always true after construction, since DoInitialize always creates the collection.
    /// </summary>
    private bool ShouldSerializeItems()
    {
      return ( m_smartItems != null );
    }

    /// <summary>
    /// With Content visibility the designer writes out the children inside the collection, not a
    /// new collection.
    /// </summary>
    [
Category( "Data" ),
Browsable( false ),
Description( "Gets the collection of child SmartItems." ),
DesignerSerializationVisibility( DesignerSerializationVisibility.Content )]

    public SmartItemCollection Items
    {
      get
      {
        return m_smartItems;
      }
    }

    internal SmartControl SubSmartControl
    {
      get
      {
        return m_subSmartControl;
      }
    }

    /// <summary>
    /// Only forgets the reference; the sub control itself is not disposed here.
    /// </summary>
    internal void ClearSubSmartControl()
    {
      m_subSmartControl = null;
    }

    /// <summary>
    /// Returns a new list wrapper on each call, filtered to visible children.
    /// </summary>
    [
DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
Description( "Gets a list of the visible child SmartItems." ),
Browsable( false )]
    public SmartItemList VisibleItems
    {
      get
      {
        if( m_smartItems != null )
          return new SmartItemList( m_smartItems, SmartItemList.EnumeratorType.VisibleSmartItems );

        return new SmartItemList();
      }
    }

    /// <summary>
    /// A fresh empty ArrayList is returned when there is no collection, so callers never get null.
    /// </summary>
    [
Browsable( false )]
    public ArrayList InternalItems
    {
      get
      {
        if( m_smartItems != null )
          return m_smartItems.InternalSmartItems;

        return new System.Collections.ArrayList();
      }
    }

    /// <summary>
    /// Compares references, so assigning a different object that is equal in value still raises
    /// TagChanged.
    /// </summary>
    [Browsable( false )]
    public object Tag
    {
      get { return m_tag; }
      set
      {
        if( m_tag != value )
        {
          m_tag = value;
          this.OnTagChanged( System.EventArgs.Empty );
          this.PropertyChanged( "Tag" );
        }
      }
    }

    /// <summary>
    /// Turning on placeholder mode for a top-level item scrolls it into view. Any change, when the
    /// item has a parent control, re-runs the parent's top-level layout so the 15 x 10 minimum and
    /// the 13-pixel padding take effect.
    /// </summary>
    internal bool ClickHereItem
    {
      get { return m_clickHereItem; }
      set
      {
        if( m_clickHereItem != value )
        {
          m_clickHereItem = value;

          if( m_clickHereItem && m_containingCollection != null && m_containingCollection.IsRootCollection )
            this.EnsureVisible();

          if( m_smartItems != null && this.ParentSmartControl != null )
            this.ParentSmartControl.Items.Layout.InvokeLayout();
        }
      }
    }

    /// <summary>
    /// The collection's available drawing size, reduced by 13 pixels of width while the design
    /// adornments are shown and clamped at zero: a 10-pixel-wide area gives 0, not -3.
    /// </summary>
    protected Size ContainerSize
    {
      get
      {
        if( this.ParentSmartControl != null && m_containingCollection != null )
        {
          Size availableSize = m_containingCollection.SizeAvailableForDrawingItems;

          if( m_clickHereItem || m_isDesignTimeSelected )
          {
            availableSize.Width = Math.Max( 0, availableSize.Width - 13 );
          }

          return availableSize;
        }

        return Size.Empty;
      }
    }

    /// <summary>
    /// BoundsChanged is raised first. Only items with a virtual control then repaint at once and
    /// pass the change on so the hosted control can follow.
    /// </summary>
    internal void InvokeBoundsChanged()
    {
      this.OnBoundsChanged( System.EventArgs.Empty );

      if( m_virtualControl != null )
      {
        this.Invalidate();

        if( this.ParentSmartControl != null )
          this.ParentSmartControl.UpdateInvalidatedRegion();

        m_virtualControl.OnSmartItemBoundsChanged( new Xceed.SmartUI.SmartItemEventArgs( this ) );
      }
    }

    protected virtual void OnBoundsChanged( EventArgs e )
    {
      if( this.BoundsChanged != null )
        this.BoundsChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Bounds property is changed." )]
    public event System.EventHandler BoundsChanged;

    /// <summary>
    /// Public clicks are reported to the parent control as ClickSource.Code; a detached item
    /// ignores the call.
    /// </summary>
    public void DoClick()
    {
      this.DoClick( ClickSource.Code );
    }

    protected void DoClick( ClickSource action )
    {
      if( this.ParentSmartControl != null )
        this.ParentSmartControl.InvokeItemClick( this, action );
    }

    /// <summary>
    /// Asks the layout for the slot at m_index, in collection coordinates. The index is checked
    /// against the larger of Count and the internal list's count; outside that range, or without a
    /// layout, Rectangle.Empty is returned.
    /// </summary>
    [Browsable( false )]
    public Rectangle Bounds
    {
      get
      {
        if( ( m_containingCollection != null && m_containingCollection.Layout != null ) &&
          m_index >= 0 && ( m_index < Math.Max( m_containingCollection.Count, m_containingCollection.InternalSmartItems.Count ) ) )
        {
          return m_containingCollection.Layout.GetBoundsForSmartItem( m_index );
        }

        return Rectangle.Empty;
      }
    }

    /// <summary>
    /// Moves Bounds into the control's coordinates by the collection's absolute offset. IsVisible
    /// is true only for an item with a containing collection, since SmartDesignMode needs
    /// ParentSmartControl, which needs the collection, so the offset lookup has one to read.
    /// </summary>
    [Browsable( false )]
    public Rectangle DisplayRectangle
    {
      get
      {
        if( this.IsVisible )
        {
          Rectangle displayRect = this.Bounds;
          displayRect.Offset( m_containingCollection.AbsoluteOffset );

          return displayRect;
        }

        return Rectangle.Empty;
      }
    }

    /// <summary>
    /// A stored rectangle separate from Bounds; Bounds asks the layout and does not read this.
    /// </summary>
    internal Rectangle InternalRectangleForStorage
    {
      get
      {
        return m_itemRectangle;
      }
      set
      {
        m_itemRectangle = value;
      }
    }

    internal void CheckVirtualControlNeed()
    {
      if( m_virtualControl != null )
        m_virtualControl.CheckControlNeed();
    }

    /// <summary>
    /// Hover, enter and leave follow the same enabled or design-mode gate as Click. Enter and leave
    /// also re-check whether the virtual control is needed before the event is raised.
    /// </summary>
    internal void InvokeMouseHover()
    {
      if( this.IsEnabled || this.SmartDesignMode )
        this.OnMouseHover( System.EventArgs.Empty );
    }

    internal void InvokeMouseEnter()
    {
      if( this.IsEnabled || this.SmartDesignMode )
      {
        this.CheckVirtualControlNeed();
        this.OnMouseEnter( System.EventArgs.Empty );
      }
    }

    internal void InvokeMouseLeave()
    {
      if( this.IsEnabled || this.SmartDesignMode )
      {
        this.CheckVirtualControlNeed();
        this.OnMouseLeave( System.EventArgs.Empty );
      }
    }

    /// <summary>
    /// Called by the collection after insertion; the virtual control is checked first, so handlers
    /// see it already updated.
    /// </summary>
    internal void InvokeAddedToCollection()
    {
      this.CheckVirtualControlNeed();
      this.OnAddedToCollection( System.EventArgs.Empty );
    }

    /// <summary>
    /// Removal only re-checks the virtual control; no event is raised.
    /// </summary>
    internal void InvokeRemovedFromCollection()
    {
      this.CheckVirtualControlNeed();
    }

    internal void InvokeMouseMove( MouseEventArgs e )
    {
      if( this.IsEnabled || this.SmartDesignMode )
        this.OnMouseMove( e );
    }

    /// <summary>
    /// The item that owns the containing collection; null for top-level items and detached items.
    /// </summary>
    [Browsable( false )]
    public SmartItem ParentItem
    {
      get
      {
        if( m_containingCollection == null )
          return null;

        return m_containingCollection.ParentItem;
      }
    }

    #region FitHeightToLayoutChanged event

    protected virtual void OnFitHeightToLayoutChanged( System.EventArgs e )
    {
      if( this.FitHeightToLayoutChanged != null )
        this.FitHeightToLayoutChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the FitHeightToLayout property is changed." )]

    public event System.EventHandler FitHeightToLayoutChanged;

    #endregion FitHeightToLayoutChanged event

    /// <summary>
    /// A change makes the containing collection's layout refresh before the event is raised, so
    /// handlers see the new layout.
    /// </summary>
    [
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( false ),
Description( "Determines if height of the item should be adjusted to the height of its layout." )]

    public bool FitHeightToLayout
    {
      get
      {
        return m_fitHeightToLayout;
      }
      set
      {
        if( m_fitHeightToLayout != value )
        {
          m_fitHeightToLayout = value;

          if( this.ContainingCollection != null )
            this.ContainingCollection.Layout.Refresh();

          this.OnFitHeightToLayoutChanged( System.EventArgs.Empty );

          this.PropertyChanged( "FitHeightToLayout" );
        }
      }
    }

    public void ResetFitHeightToLayout()
    {
      this.FitHeightToLayout = this.DefaultFitHeightToLayout;
    }

    /// <summary>
    /// Derived classes override this to change the default; DoInitialize copies it and
    /// ShouldSerializeFitHeightToLayout compares against it.
    /// </summary>
    protected virtual bool DefaultFitHeightToLayout
    {
      get
      {
        return false;
      }
    }

    protected internal bool ShouldSerializeFitHeightToLayout()
    {
      return ( this.FitHeightToLayout != this.DefaultFitHeightToLayout );
    }

    #region FitWidthToLayoutChanged event

    protected virtual void OnFitWidthToLayoutChanged( System.EventArgs e )
    {
      if( this.FitWidthToLayoutChanged != null )
        this.FitWidthToLayoutChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the FitWidthToLayout property is changed." )]

    public event System.EventHandler FitWidthToLayoutChanged;

    #endregion FitWidthToLayoutChanged event

    /// <summary>
    /// Mirrors FitHeightToLayout for width.
    /// </summary>
    [
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( false ),
Description( "Determines if width of the item should be adjusted to the width of its layout." )]

    public bool FitWidthToLayout
    {
      get
      {
        return m_fitWidthToLayout;
      }
      set
      {
        if( m_fitWidthToLayout != value )
        {
          m_fitWidthToLayout = value;

          if( this.ContainingCollection != null )
            this.ContainingCollection.Layout.Refresh();

          this.OnFitWidthToLayoutChanged( System.EventArgs.Empty );

          this.PropertyChanged( "FitWidthToLayout" );
        }
      }
    }

    public void ResetFitWidthToLayout()
    {
      this.FitWidthToLayout = this.DefaultFitWidthToLayout;
    }

    protected virtual bool DefaultFitWidthToLayout
    {
      get
      {
        return false;
      }
    }

    protected internal bool ShouldSerializeFitWidthToLayout()
    {
      return ( this.FitWidthToLayout != this.DefaultFitWidthToLayout );
    }

    #region CursorChanged event

    protected virtual void OnCursorChanged( EventArgs e )
    {
      if( this.CursorChanged != null )
        this.CursorChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Cursor property is changed." )]

    public event System.EventHandler CursorChanged;

    #endregion CursorChanged event

    /// <summary>
    /// The effective cursor is the stored value, otherwise DefaultCursor, otherwise the root
    /// control's cursor. The setter compares against that effective value, so assigning the cursor
    /// the item already inherits stores nothing. For example, with the root showing Hand and
    /// nothing stored, setting Hand is a no-op and the item keeps following the root if it later
    /// changes to Arrow.
    /// </summary>
    [
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( false ),
Description( "The cursor that is displayed when the mouse pointer is over the SmartItem." )]

    public Cursor Cursor
    {
      get
      {
        Cursor cursor = ( Cursor )this.GetPropertyValue( SmartItem.CursorPropertyKey, this.DefaultCursor );

        if( cursor == null && this.RootSmartControl != null )
        {
          return this.RootSmartControl.Cursor;
        }

        return cursor;
      }
      set
      {
        // Null is routed to ResetCursor, since SetPropertyValue would treat null as removal
        // without raising CursorChanged.
        if( value == null )
        {
          this.ResetCursor();
          return;
        }

        if( value != this.Cursor )
        {
          this.SetPropertyValue( SmartItem.CursorPropertyKey, value );
          this.OnCursorChanged( System.EventArgs.Empty );
        }
      }
    }

    /// <summary>
    /// CursorChanged is raised only when an explicit value was actually removed.
    /// </summary>
    public void ResetCursor()
    {
      if( this.Properties != null && this.Properties.Contains( CursorPropertyKey ) )
      {
        this.Properties.Remove( CursorPropertyKey );
        this.OnCursorChanged( System.EventArgs.Empty );
      }
    }

    protected virtual Cursor DefaultCursor
    {
      get
      {
        return null;
      }
    }

    /// <summary>
    /// Serialized only when a value is stored explicitly; inherited cursors and DefaultCursor are
    /// not written out.
    /// </summary>
    protected internal bool ShouldSerializeCursor()
    {
      if( this.GetPropertyValue( SmartItem.CursorPropertyKey, null ) != null )
        return true;

      return false;
    }

    #region DisabledImageIndexChanged event

    protected virtual void OnDisabledImageIndexChanged( System.EventArgs e )
    {
      if( this.DisabledImageIndexChanged != null )
        this.DisabledImageIndexChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the DisableImageIndex property is changed." )]

    public event System.EventHandler DisabledImageIndexChanged;

    #endregion DisabledImageIndexChanged event

    #region DownImageIndexChanged event

    protected virtual void OnDownImageIndexChanged( System.EventArgs e )
    {
      if( this.DownImageIndexChanged != null )
        this.DownImageIndexChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the DownImageIndex property is changed." )]

    public event System.EventHandler DownImageIndexChanged;

    #endregion DownImageIndexChanged event

    #region OverImageIndexChanged event

    protected virtual void OnOverImageIndexChanged( System.EventArgs e )
    {
      if( this.OverImageIndexChanged != null )
        this.OverImageIndexChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the OverImageIndex property is changed." )]

    public event System.EventHandler OverImageIndexChanged;

    #endregion OverImageIndexChanged event

    #region ImageIndexChanged event

    protected virtual void OnImageIndexChanged( System.EventArgs e )
    {
      if( this.ImageIndexChanged != null )
        this.ImageIndexChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the ImageIndex property is changed." )]

    public event System.EventHandler ImageIndexChanged;

    #endregion ImageIndexChanged event

    #region ImageChanged event

    protected virtual void OnImageChanged( System.EventArgs e )
    {
      if( this.ImageChanged != null )
        this.ImageChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Image property is changed." )]

    public event System.EventHandler ImageChanged;

    #endregion ImageChanged event

    [
DefaultValue( -1 ),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( true ),
Description( "Gets or sets the index of the image retrieved from the ImageList, displayed when the SmartItem is disabled." ),
Editor( "Xceed.SmartUI.Design.ImageIndexDesigner, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6", typeof( System.Drawing.Design.UITypeEditor ) ),
TypeConverter( "Xceed.SmartUI.Design.OtherImageIndexConverter, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6" )]

    public int DisabledImageIndex
    {
      // Values below -1 throw; -1 means no disabled image. The item repaints only while it is
      // effectively disabled, the only state in which this image shows. Unlike ImageIndex, the
      // ideal size is not recalculated.
      get
      {
        return m_disabledImageIndex;
      }

      set
      {
        if( value < -1 )
          throw new ArgumentOutOfRangeException( "DisabledImageIndex", value, "The disabled image index must be greater than or equal to -1." );

        if( m_disabledImageIndex != value )
        {
          m_disabledImageIndex = value;

          if( !this.IsEnabled )
            this.Refresh();

          this.OnDisabledImageIndexChanged( System.EventArgs.Empty );
        }
      }
    }

    [
DefaultValue( -1 ),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( true ),
Description( "The index of the image retrieved from the ImageList, displayed when the mouse button is pressed over the SmartItem." ),
Editor( "Xceed.SmartUI.Design.ImageIndexDesigner, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6", typeof( System.Drawing.Design.UITypeEditor ) ),
TypeConverter( "Xceed.SmartUI.Design.OtherImageIndexConverter, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6" )]

    public int DownImageIndex
    {
      // Repaints only when the change can be seen now, that is, while the item is disabled or
      // pressed.
      get
      {
        return m_downImageIndex;
      }

      set
      {
        if( value < -1 )
          throw new ArgumentOutOfRangeException( "DownImageIndex", value, "The down image index must be greater than or equal to -1." );

        if( m_downImageIndex != value )
        {
          m_downImageIndex = value;

          if( !this.IsEnabled || this.HasMouseDown )
            this.Refresh();

          this.OnDownImageIndexChanged( System.EventArgs.Empty );
        }
      }
    }

    [
DefaultValue( -1 ),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( true ),
Description( "The index of the image retrieved from the ImageList, displayed the mouse passes over the SmartItem." ),
Editor( "Xceed.SmartUI.Design.ImageIndexDesigner, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6", typeof( System.Drawing.Design.UITypeEditor ) ),
TypeConverter( "Xceed.SmartUI.Design.OtherImageIndexConverter, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6" )]

    public int OverImageIndex
    {
      // Repaints only while the item is disabled or hovered.
      get
      {
        return m_overImageIndex;
      }

      set
      {
        if( value < -1 )
          throw new ArgumentOutOfRangeException( "OverImageIndex", value, "The over image index must be greater than or equal to -1." );

        if( m_overImageIndex != value )
        {
          m_overImageIndex = value;

          if( !this.IsEnabled || this.HasMouseOver )
            this.Refresh();

          this.OnOverImageIndexChanged( System.EventArgs.Empty );
        }
      }
    }

    /// <summary>
    /// True for an explicit Image, or for an image list together with any of the normal, down or
    /// over indices; the disabled index alone does not count.
    /// </summary>
    protected bool HasImage
    {
      get
      {
        return ( ( this.Image != null ) || ( this.ImageList != null &&
          ( this.m_imageIndex != -1 || this.m_downImageIndex != -1 ||
          this.m_overImageIndex != -1 ) ) );
      }
    }

    [
DefaultValue( null ),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( true ),
Description( "The image associated with the SmartItem." )]

    public Image Image
    {
      get
      {
        return m_image;
      }

      // The ideal size is recalculated before the refresh, so the repaint already uses the new
      // size.
      set
      {
        if( m_image != value )
        {
          m_image = value;
          this.CalculateIdealSize();
          this.Refresh();

          this.OnImageChanged( System.EventArgs.Empty );

          this.PropertyChanged( "Image" );
        }
      }
    }

    [
TypeConverter( typeof( System.Windows.Forms.ImageIndexConverter )),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( true ),
Description( "The index of the image retrieved from the ImageList." ),
Editor( "Xceed.SmartUI.Design.ImageIndexDesigner, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6", typeof( System.Drawing.Design.UITypeEditor ) ),
DefaultValue( -1 )]

    public int ImageIndex
    {
      get
      {
        return m_imageIndex;
      }

      set
      {
        if( value < -1 )
          throw new ArgumentOutOfRangeException( "ImageIndex", value, "The image index must be greater than or equal to -1." );

        // Example: going from 2 to 5 only repaints, while going from -1 to 3 or from 3 to -1 also
        // re-measures the item.
        if( m_imageIndex != value )
        {
          // If one of the original or new values is negative then need to recalculate
          // the ideal size because the item's image may have been added or removed.
          bool calculateIdealSize = ( m_imageIndex < 0 || value < 0 );

          m_imageIndex = value;

          if( calculateIdealSize )
            this.CalculateIdealSize();

          this.Refresh();

          this.OnImageIndexChanged( System.EventArgs.Empty );

          this.PropertyChanged( "ImageIndex" );
        }
      }
    }

    #region ToolTipTextChanged event

    protected virtual void OnToolTipTextChanged( System.EventArgs e )
    {
      if( this.ToolTipTextChanged != null )
        this.ToolTipTextChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the ToolTipText property is changed." )]

    public event System.EventHandler ToolTipTextChanged;

    #endregion ToolTipTextChanged event

    [
DefaultValue( "" ),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Localizable( true ),
Description( "The ToolTip text associated with the SmartItem." )]

    public string ToolTipText
    {
      get
      {
        return m_toolTipText;
      }

      // No repaint or re-measure here; the text is only read when a tooltip is shown.
      set
      {
        if( m_toolTipText != value )
        {
          m_toolTipText = value;

          this.OnToolTipTextChanged( System.EventArgs.Empty );

          this.PropertyChanged( "ToolTipText" );
        }
      }
    }

    #region VisibleChanged event

    protected virtual void OnVisibleChanged( System.EventArgs e )
    {
      if( this.VisibleChanged != null )
        this.VisibleChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Visible property is changed." )]
    public event System.EventHandler VisibleChanged;

    #endregion VisibleChanged event

    /// <summary>
    /// Show and Hide only set Visible, so they raise VisibleChanged only when the value actually
    /// changes.
    /// </summary>
    public void Show()
    {
      this.Visible = true;
    }

    public void Hide()
    {
      this.Visible = false;
    }

    /// <summary>
    /// Order: the virtual control is re-checked, the layout shows or hides the slot, VisibleChanged
    /// is raised, the design-mode parent refresh runs, and in design mode the item repaints.
    /// </summary>
    private void SetVisibleCore( bool value )
    {
      m_visible = value;

      CheckVirtualControlNeed();

      if( m_containingCollection != null && m_containingCollection.Layout != null )
      {
        if( m_visible )
          m_containingCollection.Layout.ShowSmartItem( this );
        else
          m_containingCollection.Layout.HideSmartItem( this );
      }

      this.OnVisibleChanged( System.EventArgs.Empty );

      this.PropertyChanged( "Visible" );

      if( this.DesignMode )
        this.Refresh();
    }

    [
MergableProperty( true ),
Category( "Behavior" ),
Browsable( true ),
Localizable( false ),
DefaultValue( true ),
Description( "Indicates if the SmartItem is visible" )]

    public bool Visible
    {
      // Returns the item's own flag; IsVisible combines it with the parent's state and expansion.
      get
      {
        return m_visible;
      }

      set
      {
        if( m_visible != value )
          this.SetVisibleCore( value );
      }
    }

    #region ForeColorChanged event

    protected virtual void OnForeColorChanged( System.EventArgs e )
    {
      if( this.ForeColorChanged != null )
        this.ForeColorChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the ForeColor property is changed." )]

    public event System.EventHandler ForeColorChanged;

    #endregion ForeColorChanged event

    [
MergableProperty( true ),
Category( "Appearance" ),
Browsable( true ),
Localizable( false ),
Description( "The foreground color of the SmartItem." ),
TypeConverter( "Xceed.SmartUI.Design.ForeColorConverter, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6" )]

    public Color ForeColor
    {
      // Color.Empty in the field means "inherit"; the getter then asks DefaultForeColor, which by
      // default is the parent control's colour, or Color.Empty when the item is detached. The
      // setter compares against the stored field, not the effective colour, so assigning
      // Color.Empty reverts to inheritance.
      get
      {
        if( m_foreColor.IsEmpty )
          return this.DefaultForeColor;

        return m_foreColor;
      }

      set
      {
        if( value != m_foreColor )
        {
          m_foreColor = value;

          this.Refresh();
          this.OnForeColorChanged( System.EventArgs.Empty );
        }
      }
    }

    public void ResetForeColor()
    {
      this.ForeColor = Color.Empty;
    }

    internal bool IsForeColorDefined()
    {
      return ( m_foreColor != Color.Empty );
    }

    /// <summary>
    /// Derived items can override this to supply their own fallback; it is read only when no
    /// explicit colour is stored.
    /// </summary>
    protected virtual Color DefaultForeColor
    {
      get
      {
        if( this.ParentSmartControl == null )
          return Color.Empty;

        return this.ParentSmartControl.ForeColor;
      }
    }

    /// <summary>
    /// Serialized only when a colour is stored explicitly.
    /// </summary>
    protected internal bool ShouldSerializeForeColor()
    {
      return m_foreColor != Color.Empty;
    }

    #region OverForeColorChanged event

    protected virtual void OnOverForeColorChanged( System.EventArgs e )
    {
      if( this.OverForeColorChanged != null )
        this.OverForeColorChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the OverForeColor property is changed." )]

    public event System.EventHandler OverForeColorChanged;

    #endregion OverForeColorChanged event

    [
MergableProperty( true ),
DefaultValue( typeof( System.Drawing.Color ), "" ),
Category( "Appearance" ),
Browsable( true ),
Localizable( false ),
Description( "The foreground color of the SmartItem when the mouse passes over it." ),
TypeConverter( "Xceed.SmartUI.Design.OtherColorConverter, Xceed.SmartUI.Design, Version=3.1.118.0, Culture=neutral, PublicKeyToken=ba83ff368b7563c6" )]

    public Color OverForeColor
    {
      // No fallback here: Color.Empty means no hover colour, and painting code can test
      // IsOverForeColorDefined. A repaint happens only while the item is hovered.
      get
      {
        return m_overForeColor;
      }

      set
      {
        if( value != m_overForeColor )
        {
          m_overForeColor = value;

          if( this.HasMouseOver )
            this.Refresh();

          this.OnOverForeColorChanged( System.EventArgs.Empty );
        }
      }
    }

    internal bool IsOverForeColorDefined
    {
      get
      {
        return ( m_overForeColor != Color.Empty );
      }
    }

    #region EnabledChanged Event

    protected virtual void OnEnabledChanged( System.EventArgs e )
    {
      if( this.EnabledChanged != null )
        this.EnabledChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Enabled property is changed." )]
    public event System.EventHandler EnabledChanged;

    #endregion EnabledChanged Event

    [
MergableProperty( true ),
Category( "Behavior" ),
Browsable( true ),
Localizable( false ),
DefaultValue( true ),
Description( "Indicates whether the SmartItem can respond to user interaction." )]

    public bool Enabled
    {
      // The children repaint too, because each child's IsEnabled is ANDed with this item's.
      get
      {
        return m_enabled;
      }

      set
      {
        if( m_enabled != value )
        {
          m_enabled = value;
          this.CheckVirtualControlNeed();
          this.Refresh();
          this.Items.Refresh();
          this.OnEnabledChanged( System.EventArgs.Empty );

          this.PropertyChanged( "Enabled" );
        }
      }
    }

    #region UseMnemonicChanged event

    protected virtual void OnUseMnemonicChanged( System.EventArgs e )
    {
      if( this.UseMnemonicChanged != null )
        this.UseMnemonicChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the UseMnemonic property is changed." )]

    public event System.EventHandler UseMnemonicChanged;

    #endregion UseMnemonicChanged event

    /// <summary>
    /// Selects the item when it can be selected, then reports a click with ClickSource.Mnemonic.
    /// The click is sent even when selection is not possible; whether it fires is left to
    /// InvokeItemClick in the parent control.
    /// </summary>
    protected virtual void ProcessMnemonic()
    {
      if( this.CanBeSelected )
        this.Select();

      if( this.ParentSmartControl != null )
        this.ParentSmartControl.InvokeItemClick( this, ClickSource.Mnemonic );
    }


    [
MergableProperty( true ),
Category( "Behavior" ),
Browsable( true ),
Localizable( false ),
DefaultValue( true ),
Description( "Indicates if the SmartItem interprets an ampersand character (&) in its Text property to be an access key prefix character." )]

    public bool UseMnemonic
    {
      get
      {
        return m_useMnemonic;
      }

      // Only repaints; the measured size, which depends on HotkeyPrefix, is recalculated here only
      // in design mode through Refresh.
      set
      {
        if( m_useMnemonic != value )
        {
          m_useMnemonic = value;
          this.Refresh();
          this.OnUseMnemonicChanged( System.EventArgs.Empty );
        }
      }
    }

    #region FontChanged event

    protected virtual void OnFontChanged( System.EventArgs e )
    {
      if( this.FontChanged != null )
        this.FontChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Font property is changed." )]

    public event System.EventHandler FontChanged;

    #endregion FontChanged event

    #region OverFontChanged event

    protected virtual void OnOverFontChanged( System.EventArgs e )
    {
      if( this.OverFontChanged != null )
        this.OverFontChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the OverFont property is changed." )]

    public event System.EventHandler OverFontChanged;

    #endregion OverFontChanged event

    private bool ShouldSerializeFont()
    {
      return ( m_font != null );
    }

    public void ResetFont()
    {
      this.Font = null;
    }

    [
MergableProperty( true ),
Category( "Appearance" ),
Browsable( true ),
Localizable( true ),
Description( "The font of the SmartItem." )]

    public System.Drawing.Font Font
    {
      // Falls back from the item's own font to the parent control's font and then to
      // Control.DefaultFont.
      get
      {
        if( m_font != null )
          return m_font;

        if( this.ParentSmartControl != null )
          return this.ParentSmartControl.Font;

        return System.Windows.Forms.Control.DefaultFont;
      }

      // Refresh recalculates the ideal size only in design mode, so at run time a font change
      // alone does not re-measure the item.
      set
      {
        if( m_font != value )
        {
          m_font = value;
          this.Refresh();
          this.OnFontChanged( System.EventArgs.Empty );
        }
      }
    }

    private bool ShouldSerializeOverFont()
    {
      return ( m_overFont != null );
    }

    public void ResetOverFont()
    {
      this.OverFont = null;
    }

    [
Localizable( true ),
Category( "Appearance" ),
MergableProperty( true ),
Browsable( true ),
Description( "The font of the SmartItem when the mouse passes over it." )]

    public System.Drawing.Font OverFont
    {
      // Null means "use Font", so the getter never returns null while Font does not.
      get
      {
        if( m_overFont != null )
          return m_overFont;

        return this.Font;
      }

      set
      {
        if( m_overFont != value )
        {
          m_overFont = value;

          if( this.HasMouseOver )
            this.Refresh();

          this.OnOverFontChanged( System.EventArgs.Empty );
        }
      }
    }

    #region TextChanged event

    protected virtual void OnTextChanged( System.EventArgs e )
    {
      if( this.TextChanged != null )
        this.TextChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the Text property is changed." )]
    public event System.EventHandler TextChanged;

    #endregion TextChanged event

    /// <summary>
    /// Called when the parent's font changes; only items that inherit their font repaint and raise
    /// FontChanged.
    /// </summary>
    internal void OnParentFontChanged()
    {
      if( m_font == null )
      {
        this.Refresh();
        this.OnFontChanged( System.EventArgs.Empty );
      }
    }

    /// <summary>
    /// Opens the drop-down for item types that have a drop-down form; other types ignore the call.
    /// </summary>
    internal void ShowItems()
    {
      if( this.DropDownFormType != null )
        this.OpenDropDown();
    }

    protected VirtualControl VirtualControl
    {
      get
      {
        return m_virtualControl;
      }
    }

    /// <summary>
    /// Does nothing for items that have no virtual control.
    /// </summary>
    protected void SetVirtualControlBounds( Rectangle bounds )
    {
      if( m_virtualControl != null )
        m_virtualControl.SetBounds( bounds );
    }

    /// <summary>
    /// Click-here placeholders count as design-time even in a component that is not sited in a
    /// designer.
    /// </summary>
    internal bool IsDesignMode
    {
      get
      {
        if( m_clickHereItem )
          return true;

        return this.DesignMode;
      }
    }

    [
Localizable( true ),
Description( "Gets or sets the text associated with this SmartItem." ),
Category( "Appearance" ),
MergableProperty( false ),
Browsable( true )]

    public string Text
    {
      // A null field, for example from the string constructor, is replaced by an empty string on
      // first read, so Text never returns null.
      get
      {
        if( m_text == null )
          m_text = string.Empty;

        return m_text;
      }

      // After the text is stored the item is re-measured and repainted, and when the containing
      // collection is sorted it is re-sorted, which can change this item's Index.
      set
      {
        if( m_text != value )
        {
          m_text = value;

          if( m_text == null )
            m_text = string.Empty;

          CalculateIdealSize();
          this.Refresh();
          this.OnTextChanged( System.EventArgs.Empty );
          this.PropertyChanged( "Text" );

          // sort only if the parent is sorted
          if( m_containingCollection != null && m_containingCollection.Sorted )
            m_containingCollection.Sort();
        }
      }
    }



    /// <summary>
    /// Restores DefaultText when a derived class supplies one, otherwise the empty string, through
    /// the setter, so events and re-sorting still happen.
    /// </summary>
    public void ResetText()
    {
      if( this.DefaultText == null )
        this.Text = string.Empty;
      else
        this.Text = this.DefaultText;
    }

    /// <summary>
    /// Null means there is no default text; constructors and ResetText then use the empty string.
    /// </summary>
    protected virtual string DefaultText
    {
      get
      {
        return null;
      }
    }

    /// <summary>
    /// With no default, any non-empty text is serialized; with a default, only text that differs
    /// from it.
    /// </summary>
    private bool ShouldSerializeText()
    {
      if( this.DefaultText == null )
        return ( m_text != null && m_text.Length > 0 );
      else
        return m_text != this.DefaultText;
    }

    /// <summary>
    /// Makes every ancestor visible through the virtual MakeVisible, then this item, and then
    /// scrolls the parent control's collection so the item's display rectangle lies inside the
    /// client area. Updates stay locked during the calculation and are unlocked in finally, even
    /// when it throws. It throws InvalidOperationException for a detached item.
    /// </summary>
    public virtual void EnsureVisible()
    {
      if( m_containingCollection == null || this.ParentSmartControl == null )
        throw new System.InvalidOperationException( "An attempt was made to bring into view a SmartItem that does not have a parent." );

      SmartItem containingItem = this.ParentItem;

      while( containingItem != null )
      {
        containingItem.MakeVisible();
        containingItem = containingItem.ParentItem;
      }

      this.Visible = true;

      this.ParentSmartControl.LockUpdate = true;

      try
      {
        // The display rectangle and the client area are both moved by the current scroll offset,
        // so the differences below are in scroll units.
        System.Drawing.Rectangle displayRect = this.DisplayRectangle;
        Xceed.SmartUI.UIStyle.Margins containerMargins = this.ParentSmartControl.Items.Margins;

        displayRect.Offset( this.ParentSmartControl.Items.OffsetScrollBars );

        System.Drawing.Rectangle containerClientRect = new Rectangle( this.ParentSmartControl.Items.OffsetScrollBars.X + containerMargins.Left,
          this.ParentSmartControl.Items.OffsetScrollBars.Y + containerMargins.Top, this.ParentSmartControl.Items.SizeAvailableForDrawingItems.Width,
          this.ParentSmartControl.Items.SizeAvailableForDrawingItems.Height );

        System.Drawing.Point containerOffsetNeeded = System.Drawing.Point.Empty;

        // Example: client area top 0 and bottom 100, item top 90 and height 30 (bottom 120). It is
        // cut off only at the bottom and fits, so the offset grows by 120 - 100 = 20. An item
        // taller than the area is aligned by its top edge instead.
        if( displayRect.Bottom > containerClientRect.Bottom && displayRect.Top > containerClientRect.Top )
        {
          // The element is cut off at the bottom and not at the top.
          if( displayRect.Height < containerClientRect.Height )
          {
            containerOffsetNeeded.Offset( 0, displayRect.Bottom - containerClientRect.Bottom );
          }
          else // Make sure the upper part of the element is aligned in the upper corner
          {
            containerOffsetNeeded.Offset( 0, displayRect.Top - containerClientRect.Top );
          }
        }
        else if( displayRect.Top < containerClientRect.Top && displayRect.Bottom < containerClientRect.Bottom )
        {
          // The element is cut off at the top and not at the bottom.
          if( displayRect.Height < containerClientRect.Height )
          {
            containerOffsetNeeded.Offset( 0, displayRect.Top - containerClientRect.Top );
          }
          else
          {
            containerOffsetNeeded.Offset( 0, displayRect.Bottom - containerClientRect.Bottom );
          }
        }

        // The same rule applied to the horizontal axis, with the left edge used when the item is
        // wider than the area.
        if( displayRect.Right > containerClientRect.Right && displayRect.Left > containerClientRect.Left )
        {
          // The element is cut off at the right and not at the left.
          if( displayRect.Width < containerClientRect.Width )
          {
            containerOffsetNeeded.Offset( displayRect.Right - containerClientRect.Right, 0 );
          }
          else // Make sure the left part of the element is aligned in the left corner
          {
            containerOffsetNeeded.Offset( displayRect.Left - containerClientRect.Left, 0 );
          }
        }
        else if( displayRect.Left < containerClientRect.Left && displayRect.Right < containerClientRect.Right )
        {
          // The element is cut off at the left and not at the right.
          if( displayRect.Width < containerClientRect.Width )
          {
            containerOffsetNeeded.Offset( displayRect.Left - containerClientRect.Left, 0 );
          }
          else
          {
            containerOffsetNeeded.Offset( displayRect.Right - containerClientRect.Right, 0 );
          }
        }

        // The needed delta is added to the current scroll position and assigned once; an item that
        // is already fully visible leaves the scroll position untouched.
        if( !containerOffsetNeeded.IsEmpty )
        {
          containerOffsetNeeded.Offset( this.ParentSmartControl.Items.OffsetScrollBars.X, this.ParentSmartControl.Items.OffsetScrollBars.Y );

          this.ParentSmartControl.Items.OffsetScrollBars = containerOffsetNeeded;
        }
      }
      finally
      {
        this.ParentSmartControl.LockUpdate = false;
      }
    }

    /// <summary>
    /// Derived items can override this to expand as well as show themselves when a descendant is
    /// brought into view.
    /// </summary>
    protected virtual void MakeVisible()
    {
      this.Visible = true;
    }

    /// <summary>
    /// Called by the collection; IndexChanged is raised only when the index really changes.
    /// </summary>
    internal void SetIndex( int newIndex )
    {
      if( m_index != newIndex )
      {
        m_index = newIndex;

        this.OnIndexChanged( System.EventArgs.Empty );
      }
    }

    [Browsable( false )]
    public virtual System.Windows.Forms.ImageList ImageList
    {
      // The parent item's ItemsImageList takes precedence; when it has none, the parent control's
      // list is used, and a detached item has no list.
      get
      {
        if( this.ParentItem != null && this.ParentItem.ItemsImageList != null )
          return this.ParentItem.ItemsImageList;
        else if( this.ParentSmartControl != null )
          return this.ParentSmartControl.ItemsImageList;

        return null;
      }

    }

    #region ItemsImageListChanged event

    /// <summary>
    /// Private, so derived classes cannot intercept this event the way they can the others.
    /// </summary>
    private void OnItemsImageListChanged( System.EventArgs e )
    {
      if( this.ItemsImageListChanged != null )
        this.ItemsImageListChanged( this, e );
    }

    [
Category( "Property Changed" ),
Browsable( true ),
Description( "Raised when the value of the ItemsImageList property is changed." )]

    public event System.EventHandler ItemsImageListChanged;

    #endregion ItemsImageListChanged event

    [
DefaultValue( ( string )null ),
Category( "Appearance" ),
Browsable( true ),
Localizable( true ),
MergableProperty( false ),
Description( "The list of images that will be used by the child items of the SmartItem." )]

    public System.Windows.Forms.ImageList ItemsImageList
    {
      // Kept in the sparse property table, so a null assignment removes the entry. The children
      // are refreshed with true so they pick up the new list.
      get
      {
        return ( System.Windows.Forms.ImageList )this.GetPropertyValue( SmartItem.ItemsImageListPropertyKey, null );
      }

      set
      {
        if( value != this.ItemsImageList )
        {
          this.SetPropertyValue( SmartItem.ItemsImageListPropertyKey, value );
          this.OnItemsImageListChanged( System.EventArgs.Empty );
          this.Items.Refresh( true );
        }
      }
    }

    /// <summary>
    /// An explicit Image gives its own size. Otherwise the image list's uniform size is returned
    /// whenever a list exists, even when no index is set.
    /// </summary>
    [Browsable( false )]
    public Size ImageSize
    {
      get
      {
        if( m_image != null )
          return m_image.Size;
        else
        {
          System.Windows.Forms.ImageList imageList = this.ImageList;

          if( imageList != null )
            return imageList.ImageSize;
        }

        return Size.Empty;
      }
    }

    /// <summary>
    /// Always false: the index follows from the order of the collection, so it is never written
    /// out.
    /// </summary>
    private bool ShouldSerializeIndex()
    {
      return false;
    }

    [
DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
Category( "Appearance" ),
MergableProperty( false ),
Browsable( true ),
Localizable( false ),
Description( "The zero-based index of the SmartItem within its ContainingCollection." )]

    public int Index
    {
      get
      {
        return m_index;
      }

      // An item in a sorted collection cannot be moved, and negative values throw. Values past the
      // end are clamped to Count - 1, and in design mode to Count - 2. With a Count of 5, setting
      // 9 gives 4, or 3 in design mode. If the clamp lands below zero, as with a Count of 1 in
      // design mode, nothing moves. A detached item ignores the setter.
      set
      {
        if( m_containingCollection != null )
        {
          if( m_containingCollection.Sorted )
          {
            throw new System.InvalidOperationException(
              "An attempt was made to set the Index property of a SmartItem which is part of a sorted SmartItemCollection." );
          }

          if( value < 0 )
            throw new System.ArgumentOutOfRangeException( "Index", value, "Index must be greater or equal to zero." );

          // Values at or above Count are clamped to Count - 1.
          if( value >= m_containingCollection.Count )
            value = m_containingCollection.Count - 1;

          if( this.DesignMode && value > ( m_containingCollection.Count - 2 ) )
            value = ( m_containingCollection.Count - 2 );

          if( ( m_index != value ) && value >= 0 )
          {
            m_containingCollection.ChangeItemIndex( m_index, value );
          }
        }
      }
    }

    [
Category( "Data" ),
Localizable( false ),
DefaultValue( "" ),
MergableProperty( false ),
Browsable( true ),
Description( "A unique string which identifies the SmartItem in its ContainingCollection." )]

    public string Key
    {
      get
      {
        return m_key;
      }

      // When attached, the old key is removed from the collection's key map and a non-empty new
      // key is added. The duplicate check that throws ArgumentException sits inside the branch for
      // an item that already had a key. A detached item just stores the value.
      set
      {
        if( m_key != value )
        {
          if( m_containingCollection != null )
          {
            if( m_key != String.Empty )
            {
              if( m_containingCollection.Contains( value ) )
              {
                throw new System.ArgumentException( "A SmartItem with Key '" + value + "' already exists in the collection.", "Key" );
              }

              m_containingCollection.RemoveKey( m_key );
            }

            if( value != String.Empty )
            {
              m_containingCollection.AddKey( value, this );
            }
          }

          m_key = value;

          this.OnKeyChanged( System.EventArgs.Empty );
        }
      }
    }

    /// <summary>
    /// Only items with a virtual control follow scrolling. They unsubscribe from the old collection
    /// before subscribing to the new one, so moving between collections never leaves two handlers.
    /// This relies on m_virtualControl being fixed at construction.
    /// </summary>
    internal void SetItemsCollection( SmartItemCollection collection )
    {
      if( m_virtualControl != null && m_containingCollection != null )
        m_containingCollection.ScrollChange -= new EventHandler( ContainingCollection_ScrollChange );

      m_containingCollection = collection;

      if( m_virtualControl != null && m_containingCollection != null )
        m_containingCollection.ScrollChange += new EventHandler( ContainingCollection_ScrollChange );
    }

    /// <summary>
    /// Repositions the hosted control whenever the containing collection scrolls.
    /// </summary>
    private void ContainingCollection_ScrollChange( object sender, EventArgs e )
    {
      Trace.Assert( m_virtualControl != null );
      m_virtualControl.UpdateControlLocation();
    }

    [Browsable( false )]
    public SmartItemCollection ContainingCollection
    {
      get
      {
        return m_containingCollection;
      }
    }

    /// <summary>
    /// The property name is not used; in design mode any change repaints the whole parent control.
    /// </summary>
    internal void PropertyChanged( string propertyName )
    {
      if( this.DesignMode && this.ParentSmartControl != null )
        this.ParentSmartControl.Refresh();
    }

    /// <summary>
    /// Invalidates the old area. In design mode it then re-measures and invalidates again, since
    /// the size and therefore the display rectangle may have changed. Finally the parent control
    /// repaints the invalidated region. A detached item is not refreshed.
    /// </summary>
    public void Refresh()
    {
      if( this.ParentSmartControl != null )
      {
        this.Invalidate();

        if( this.DesignMode )
        {
          this.CalculateIdealSize();
          this.Invalidate();
        }

        this.ParentSmartControl.UpdateInvalidatedRegion();
      }
    }

    /// <summary>
    /// An empty or zero-size display rectangle, such as for a hidden item, invalidates nothing.
    /// </summary>
    internal void Invalidate()
    {
      if( this.ParentSmartControl != null )
      {
        Rectangle rect = this.DisplayRectangle;

        if( rect.Width > 0 && rect.Height > 0 )
          this.ParentSmartControl.Invalidate( rect );
      }
    }

    /// <summary>
    /// A disabled root control disables everything. Otherwise the item's own flag is ANDed up the
    /// ParentItem chain, so disabling one item disables all its descendants without changing their
    /// Enabled values.
    /// </summary>
    [Browsable( false )]
    public bool IsEnabled
    {
      get
      {
        if( this.RootSmartControl != null && !this.RootSmartControl.Enabled )
          return false;

        if( this.ParentItem != null )
          return m_enabled && this.ParentItem.IsEnabled;
        else
          return m_enabled;
      }
    }

    /// <summary>
    /// True when this item or any descendant is the root control's selected item.
    /// </summary>
    [Browsable( false )]
    public bool IsSelected
    {
      get
      {
        if( this.Selected )
          return true;

        foreach( SmartItem item in this.Items )
        {
          if( item.IsSelected )
            return true;
        }

        return false;
      }
    }

    protected internal bool SmartDesignMode
    {
      get
      {
        return this.ParentSmartControl != null && this.ParentSmartControl.SmartDesignMode;
      }
    }

    /// <summary>
    /// In smart design mode every attached item counts as visible. Top-level and first-level items
    /// use their own flag; deeper items also need a visible parent and, when the parent is
    /// IExpandable, an expanded parent.
    /// </summary>
    [Browsable( false )]
    public virtual bool IsVisible
    {
      get
      {
        if( this.SmartDesignMode )
          return true;

        if( m_containingCollection == null )
          return false;

        if( this.ParentItem == null || m_containingCollection.IsFirstLevelCollection )
          return m_visible;

        bool isVisible = m_visible && this.ParentItem.IsVisible;
        if( isVisible )
        {
          IExpandable container = this.ParentItem as IExpandable;
          if( container != null )
            isVisible = container.Expanded;
        }

        return isVisible;
      }
    }

    /// <summary>
    /// The base AllowTabStop returns false, so only derived items that override it take part in tab
    /// navigation, and then only when CanBeSelected.
    /// </summary>
    internal bool AllowTabStopInternal( SmartItem selectedSmartItem, bool forward )
    {
      return this.CanBeSelected && this.AllowTabStop( selectedSmartItem, forward );
    }

    protected virtual bool AllowTabStop( SmartItem selectedSmartItem, bool forward )
    {
      return false;
    }

    /// <summary>
    /// For letter keys the Keys value equals the uppercase character code, for example Keys.A is 65
    /// and becomes 'A'. Values with modifier bits exceed the char range, and there Convert.ToChar
    /// throws OverflowException.
    /// </summary>
    public bool IsMnemonic( Keys key )
    {
      return System.Windows.Forms.Control.IsMnemonic( Convert.ToChar( key, CultureInfo.InvariantCulture ), m_text );
    }

    [
Browsable( false )]
    public virtual bool CanBeSelected
    {
      // Visible and enabled items can be selected; in smart design mode every item can.
      get
      {
        return ( ( this.IsVisible && this.IsEnabled ) || this.SmartDesignMode );
      }
    }

    /// <summary>
    /// Focuses the parent control first, but only outside design mode and only when focus is not
    /// already on the control or one of its sub controls, and then marks this item selected.
    /// </summary>
    public void Select()
    {
      if( this.CanBeSelected )
      {
        if( this.ParentSmartControl != null &&
          this.ParentSmartControl.CanSelect &&
          this.ParentSmartControl.CanFocus &&
          !this.ParentSmartControl.SmartDesignMode &&
          !this.ParentSmartControl.Focused &&
          !this.ParentSmartControl.SubControlHasFocus )
        {
          this.ParentSmartControl.Focus();
        }

        this.Selected = true;
      }
    }

    [Browsable( false )]
    public bool Focused
    {
      // True for the selected item only while the parent or root control, or a sub control of
      // either, has focus, and neither control is in the middle of losing it.
      get
      {
        if( this.Selected )
        {
          if( this.ParentSmartControl != null || this.RootSmartControl != null )
          {
            bool parentWhileLeaving;
            bool parentHasFocusInternal;
            bool parentSubControlHasFocus;

            if( this.ParentSmartControl != null )
            {
              parentWhileLeaving = this.ParentSmartControl.WhileLeaving;
              parentHasFocusInternal = this.ParentSmartControl.Focused;
              parentSubControlHasFocus = this.ParentSmartControl.SubControlHasFocus;
            }
            else
            {
              parentWhileLeaving = false;
              parentHasFocusInternal = false;
              parentSubControlHasFocus = false;
            }

            bool rootWhileLeaving;
            bool rootHasFocusInternal;
            bool rootSubControlHasFocus;

            if( this.RootSmartControl != null )
            {
              rootWhileLeaving = this.RootSmartControl.WhileLeaving;
              rootHasFocusInternal = this.RootSmartControl.Focused;
              rootSubControlHasFocus = this.RootSmartControl.SubControlHasFocus;
            }
            else
            {
              rootWhileLeaving = false;
              rootHasFocusInternal = false;
              rootSubControlHasFocus = false;
            }

            return ( !parentWhileLeaving && !rootWhileLeaving &&
              ( parentHasFocusInternal || parentSubControlHasFocus || rootHasFocusInternal ||
              rootSubControlHasFocus ) );
          }
        }

        return false;
      }
    }

    [
Browsable( false ),
DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
DefaultValue( false )]
    public bool Selected
    {
      // Selection is a single SelectedItem on the root control, so at most one item in a whole
      // tree is selected. A detached item is never selected.
      get
      {
        return this.RootSmartControl != null && this.RootSmartControl.SelectedItem == this;
      }

      set
      {
        if( this.RootSmartControl != null )
        {
          if( value )
          {
            this.RootSmartControl.SelectedItem = this;
            this.CheckVirtualControlNeed();
          }
          else
          {
            // Clearing is conditional, so setting false on an item that is not selected leaves
            // another item's selection alone.
            if( this.RootSmartControl.SelectedItem == this )
              this.RootSmartControl.SelectedItem = null;
          }
        }
      }
    }

    /// <summary>
    /// Called from the base constructor before the derived constructor body; a null result keeps
    /// the collection's own layout.
    /// </summary>
    protected virtual SmartLayout CreateDefaultLayout()
    {
      return null;
    }

    /// <summary>
    /// Called once, from the base constructor; a null result means the item never hosts a control,
    /// and every virtual-control call in this class is skipped.
    /// </summary>
    protected virtual VirtualControl CreateVirtualControl()
    {
      return null;
    }

    /// <summary>
    /// The design-mode repaint runs after SelectedChanged handlers, so they see the state before
    /// the repaint.
    /// </summary>
    internal void InvokeSelectedChanged()
    {
      this.OnSelectedChanged( System.EventArgs.Empty );
      this.PropertyChanged( "SelectedSmartItem" );
    }

    /// <summary>
    /// Focus entering or leaving re-checks the virtual control and repaints the item so it shows
    /// its focus state.
    /// </summary>
    internal void InvokeEnter()
    {
      this.CheckVirtualControlNeed();
      this.Refresh();
    }
    internal void InvokeLeave()
    {
      this.CheckVirtualControlNeed();
      this.Refresh();
    }

    private bool m_clickHereItem = false;

    /// <summary>
    /// Created on first write by SetPropertyValue; null while no sparse value has ever been set,
    /// which ResetCursor allows for.
    /// </summary>
    private Hashtable m_properties = null;
    internal Hashtable Properties
    {
      get
      {
        return m_properties;
      }
    }

    /// <summary>
    /// Assigned once in DoInitialize and never replaced.
    /// </summary>
    private SmartItemCollection m_smartItems = null;
    /// <summary>
    /// Set by CreateSubSmartControl and cleared by ClearSubSmartControl.
    /// </summary>
    private SmartControl m_subSmartControl = null;

    /// <summary>
    /// Last measured size before the IdealSize minimum is applied; CalcNewSize writes it only when
    /// the size changes.
    /// </summary>
    private Size m_idealSize = Size.Empty;
    /// <summary>
    /// Set only through SetItemsCollection, so the scroll subscription for virtual controls stays
    /// in step.
    /// </summary>
    private SmartItemCollection m_containingCollection = null;
    private bool m_isDesignTimeSelected = false;

    /// <summary>
    /// Written by the collection through SetIndex; Bounds uses it to find the layout slot.
    /// </summary>
    private int m_index = 0;

    private Rectangle m_itemRectangle = System.Drawing.Rectangle.Empty;
    /// <summary>
    /// Empty means no key; the Key setter adds only non-empty keys to the collection's key map.
    /// </summary>
    private string m_key = string.Empty;
    private string m_text = string.Empty;
  }
}
