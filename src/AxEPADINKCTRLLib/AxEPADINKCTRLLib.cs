/*
 * Hosts an ActiveX pad control inside a Windows Forms AxHost, so a form can set its properties,
 * call its methods and receive its callbacks as .NET events. AxPad gets the control's IPad
 * interface in AttachInterfaces, and each wrapped member throws InvalidActiveXStateException while
 * that interface is null. CreateSink registers an AxPadEventMulticaster on the control's
 * _IPadEvents connection point, and DetachSink disconnects it. Each COM callback reaches the
 * multicaster, which packs its arguments into an event-data object and calls back into AxPad to
 * invoke the subscribed handlers.
 */
namespace AxEPADINKCTRLLib
{
  using System.Runtime.InteropServices;
  using System.ComponentModel;
  using System.Drawing.Design;
  using System;
  using System.Windows.Forms;
  using EPADINKCTRLLib;
  
  
  /// <summary>
  /// The CLSID in ClsidAttribute and the string given to the base constructor name the same COM
  /// class, so a change to one must also be made to the other.
  /// </summary>
  [System.ComponentModel.DefaultEvent("OnHandleData")]
  [System.ComponentModel.DesignTimeVisible(true)]
  [System.Windows.Forms.AxHost.ClsidAttribute("{153f3497-03a4-4dab-b2bb-fab40db66ffc}")]
  public class AxPad : AxHost
  {
    /// <summary>
    /// Assigned only in AttachInterfaces. If the cast there fails, the exception is swallowed and
    /// this stays null, so every member below then throws InvalidActiveXStateException.
    /// </summary>
    private IPad ocx;
    /// <summary>
    /// Kept as a field so the sink object stays referenced for as long as the connection point
    /// holds it.
    /// </summary>
    private AxPadEventMulticaster eventMulticaster;
    /// <summary>
    /// Created in CreateSink and used only by DetachSink. If CreateSink failed, this is still null,
    /// and the catch in DetachSink absorbs the resulting exception.
    /// </summary>
    private AxHost.ConnectionPointCookie cookie;
    /// <summary>
    /// Backing delegates for the two public events. Each is null until a handler subscribes, which
    /// is why the Raise methods check for null before invoking.
    /// </summary>
    private _IPadEvents_OnHandleDataEventHandler OnOnHandleDataEvent;
    private _IPadEvents_OnPenMoveEventHandler OnOnPenMoveEvent;
    public event _IPadEvents_OnHandleDataEventHandler OnHandleData
    {
      // Synchronized locks the AxPad instance during add and remove, so two threads that subscribe
      // at once cannot overwrite each other's combined delegate.
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      add
      {
        this.OnOnHandleDataEvent = (_IPadEvents_OnHandleDataEventHandler)System.Delegate.Combine(this.OnOnHandleDataEvent, value);
      }
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      remove
      {
        this.OnOnHandleDataEvent = (_IPadEvents_OnHandleDataEventHandler)System.Delegate.Remove(this.OnOnHandleDataEvent, value);
      }
    }
    
    public event _IPadEvents_OnPenMoveEventHandler OnPenMove
    {
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      add
      {
        this.OnOnPenMoveEvent = (_IPadEvents_OnPenMoveEventHandler)System.Delegate.Combine(this.OnOnPenMoveEvent, value);
      }
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      remove
      {
        this.OnOnPenMoveEvent = (_IPadEvents_OnPenMoveEventHandler)System.Delegate.Remove(this.OnOnPenMoveEvent, value);
      }
    }
    
    /// <summary>
    /// Passes the CLSID to AxHost, which creates the COM object later. Until then the interface
    /// field is null and calls through this wrapper throw.
    /// </summary>
    public AxPad() : 
            base("153f3497-03a4-4dab-b2bb-fab40db66ffc")
    {
    }
    
    /// <summary>
    /// Write-only: there is no getter, Browsable(false) hides it from the property grid, and Hidden
    /// stops the designer from writing its value into generated code.
    /// </summary>
    [DispId(6)]
    [DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public virtual EPADINKCTRLLib.State Light
    {
      set
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Light", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
	}
        this.ocx.Light = value;
      }
    }
    
    /// <summary>
    /// Unlike Light, this property has a getter and is not marked Browsable(false), so it appears
    /// in the property grid. Hidden still keeps its value out of designer-generated code.
    /// </summary>
    [DispId(9)]
    [DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
    public virtual short PenWidth
    {
      get
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PenWidth", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
	}
        return this.ocx.PenWidth;
      }
      set
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("PenWidth", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
	}
        this.ocx.PenWidth = value;
      }
    }
    
    [DispId(13)]
    [DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public virtual EPADINKCTRLLib._TextAlignment TextAlignment
    {
      set
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("TextAlignment", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
	}
        this.ocx.TextAlignment = value;
      }
    }
    
    [DispId(14)]
    [DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
    public virtual EPADINKCTRLLib.FontNameS FontName
    {
      get
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("FontName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertyGet);
	}
        return this.ocx.FontName;
      }
      set
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("FontName", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
	}
        this.ocx.FontName = value;
      }
    }
    
    [DispId(15)]
    [DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public virtual int ShowCloseButton
    {
      set
      {
        if ((this.ocx == null))
	{
	  throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ShowCloseButton", System.Windows.Forms.AxHost.ActiveXInvokeKind.PropertySet);
	}
        this.ocx.ShowCloseButton = value;
      }
    }
    
    /// <summary>
    /// Returns the control's integer result unchanged, so any meaning of the value comes from the
    /// control itself.
    /// </summary>
    public virtual int OpenConnection()
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("OpenConnection", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      return this.ocx.OpenConnection();
    }
    
    public virtual void CloseConnection()
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CloseConnection", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.CloseConnection();
    }
    
    public virtual void SetBitmap(string bstrPath, int layer, int screenID)
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetBitmap", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.SetBitmap(bstrPath, layer, screenID);
    }
    
    public virtual void SetInkRgn(int leftX, int topY, int rightX, int bottomY)
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetInkRgn", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.SetInkRgn(leftX, topY, rightX, bottomY);
    }
    
    public virtual void Clear(int layer, int color)
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Clear", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.Clear(layer, color);
    }
    
    public virtual void SetEventRect(int leftX, int topY, int rightX, int bottomY, int eventID)
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetEventRect", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.SetEventRect(leftX, topY, rightX, bottomY, eventID);
    }
    
    public virtual void GetImage(string bstrPath, int width, int height)
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetImage", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.GetImage(bstrPath, width, height);
    }
    
    public virtual void ClearEventRects()
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ClearEventRects", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      this.ocx.ClearEventRects();
    }
    
    /// <summary>
    /// Forwards all five arguments unchanged and returns the control's integer result as is.
    /// </summary>
    public virtual int CreateScreen(EPADINKCTRLLib.ScreenType stype, EPADINKCTRLLib.ButtonType btype, string disptext, EPADINKCTRLLib.FontSize fsize, int screenID)
    {
      if ((this.ocx == null))
      {
        throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CreateScreen", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
      }
      return this.ocx.CreateScreen(stype, btype, disptext, fsize, screenID);
    }
    
    /// <summary>
    /// The multicaster must exist before the cookie, because ConnectionPointCookie registers that
    /// object as the _IPadEvents sink. Any failure is swallowed, and then neither event is ever
    /// raised.
    /// </summary>
    protected override void CreateSink()
    {
      try
      {
        this.eventMulticaster = new AxPadEventMulticaster(this);
        this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(EPADINKCTRLLib._IPadEvents));
      }
      catch (System.Exception )
      {
      }
    }
    
    /// <summary>
    /// Disconnect unregisters the sink from the control's connection point, after which the
    /// multicaster no longer forwards callbacks.
    /// </summary>
    protected override void DetachSink()
    {
      try
      {
        this.cookie.Disconnect();
      }
      catch (System.Exception )
      {
      }
    }
    
    /// <summary>
    /// AxHost calls this once the underlying control exists. GetOcx returns that object, and the
    /// cast to IPad fails if it does not implement that interface.
    /// </summary>
    protected override void AttachInterfaces()
    {
      try
      {
        this.ocx = ((EPADINKCTRLLib.IPad)(this.GetOcx()));
      }
      catch (System.Exception )
      {
      }
    }
    
    /// <summary>
    /// Invoked by the multicaster with this AxPad as sender. The null check skips the call when no
    /// handler is subscribed.
    /// </summary>
    internal void RaiseOnOnHandleData(object sender, _IPadEvents_OnHandleDataEvent e)
    {
      if ((this.OnOnHandleDataEvent != null))
      {
        this.OnOnHandleDataEvent(sender, e);
      }
    }
    
    internal void RaiseOnOnPenMove(object sender, _IPadEvents_OnPenMoveEvent e)
    {
      if ((this.OnOnPenMoveEvent != null))
      {
        this.OnOnPenMoveEvent(sender, e);
      }
    }
  }
  
  /// <summary>
  /// Carries one OnHandleData callback's four integers as public fields, copied as is from the COM
  /// arguments.
  /// </summary>
  public class _IPadEvents_OnHandleDataEvent
  {
    
    public int x;
    public int y;
    public int screenID;
    public int eventID;
    
    public _IPadEvents_OnHandleDataEvent(int x, int y, int screenID, int eventID)
    {
      this.x = x;
      this.y = y;
      this.screenID = screenID;
      this.eventID = eventID;
    }
  }
  
  /// <summary>
  /// Carries one OnPenMove callback's seven integers as public fields, with no conversion of the
  /// values.
  /// </summary>
  public class _IPadEvents_OnPenMoveEvent
  {
    
    public int x;
    public int y;
    public int pressure;
    public int fTouch;
    public int fTap;
    public int buttonState;
    public int dwTimeStamp;
    
    public _IPadEvents_OnPenMoveEvent(int x, int y, int pressure, int fTouch, int fTap, int buttonState, int dwTimeStamp)
    {
      this.x = x;
      this.y = y;
      this.pressure = pressure;
      this.fTouch = fTouch;
      this.fTap = fTap;
      this.buttonState = buttonState;
      this.dwTimeStamp = dwTimeStamp;
    }
  }
  
  /// <summary>
  /// ClassInterface None means COM sees only the _IPadEvents implementation, not a generated class
  /// interface, and that is the interface the connection point calls through.
  /// </summary>
  [ClassInterface(ClassInterfaceType.None)]
  public class AxPadEventMulticaster : EPADINKCTRLLib._IPadEvents
  {
    
    private AxPad parent;
    
    /// <summary>
    /// Holds the owning AxPad so that each callback can be routed to that control's Raise methods.
    /// </summary>
    public AxPadEventMulticaster(AxPad parent)
    {
      this.parent = parent;
    }
    
    /// <summary>
    /// Called by the control through the connection point. It builds a fresh event object for each
    /// callback and passes the parent as sender, so handlers see the AxPad rather than this sink.
    /// </summary>
    public virtual void OnHandleData(int x, int y, int screenID, int eventID)
    {
      _IPadEvents_OnHandleDataEvent e = new _IPadEvents_OnHandleDataEvent(x, y, screenID, eventID);
      this.parent.RaiseOnOnHandleData(this.parent, e);
    }
    
    /// <summary>
    /// Follows the same path as OnHandleData for the seven pen-move arguments.
    /// </summary>
    public virtual void OnPenMove(int x, int y, int pressure, int fTouch, int fTap, int buttonState, int dwTimeStamp)
    {
      _IPadEvents_OnPenMoveEvent e = new _IPadEvents_OnPenMoveEvent(x, y, pressure, fTouch, fTap, buttonState, dwTimeStamp);
      this.parent.RaiseOnOnPenMove(this.parent, e);
    }
  }
  
  /// <summary>
  /// Both handler types follow the (sender, data) shape, with sender set to the AxPad that raised
  /// the event.
  /// </summary>
  public delegate void _IPadEvents_OnHandleDataEventHandler(object sender, _IPadEvents_OnHandleDataEvent e);
  
  public delegate void _IPadEvents_OnPenMoveEventHandler(object sender, _IPadEvents_OnPenMoveEvent e);
}
