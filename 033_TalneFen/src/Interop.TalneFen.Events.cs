#pragma warning disable CS1591

namespace TalneFen
{


    /// <summary>
    /// Interface _DDtmTrendViewer31Events 
    /// </summary>
    [System.Runtime.InteropServices.ComImport]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
    [System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [System.Runtime.InteropServices.Guid("20D84654-9DF7-4E13-9D5B-DCBC4495073D")]
    public interface _DDtmTrendViewer31Events
    {
        
        /// <summary>
        /// DispIds -600 through -607 are the standard OLE numbers for the stock click, key and
        /// mouse events. The control's own events use positive DispIds from 1 upward.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-600)]
        void Click();
    
        /// <summary>
        /// Standard DispId -601. Like Click it takes no arguments, so a handler learns nothing from
        /// the call itself.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-601)]
        void DblClick();
    
        /// <summary>
        /// KeyCode is passed by reference, so a sink can change it and the calling side sees the
        /// new value after the call. Shift is passed by value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-602)]
        void KeyDown(
                        ref short KeyCode, 
                        short Shift);
    
        /// <summary>
        /// The only argument is passed by reference, so a handler can change the value the caller
        /// sees after the call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-603)]
        void KeyPress(ref short KeyAscii);
    
        /// <summary>
        /// Same parameter list as KeyDown, including the by-reference KeyCode, and uses DispId
        /// -604.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-604)]
        void KeyUp(
                        ref short KeyCode, 
                        short Shift);
    
        /// <summary>
        /// x and y are ints aliased to the stdole OLE_XPOS_PIXELS and OLE_YPOS_PIXELS types. Button
        /// and Shift arrive as shorts.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-605)]
        void MouseDown(
                        short Button, 
                        short Shift, 
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, 
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
    
        /// <summary>
        /// Same parameter list as MouseDown; only the DispId, -606, tells the two apart.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-606)]
        void MouseMove(
                        short Button, 
                        short Shift, 
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, 
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
    
        /// <summary>
        /// Same parameter list as MouseDown and MouseMove, dispatched by DispId -607.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(-607)]
        void MouseUp(
                        short Button, 
                        short Shift, 
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, 
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
    
        /// <summary>
        /// The In attribute makes the curve object an input only: the handler receives an IDispatch
        /// reference, and nothing is copied back to the caller.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(1)]
        void CurveAuxChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object Curve);
    
        /// <summary>
        /// Carries two IDispatch objects, ruler first and curve second. Both have the same type, so
        /// swapping them in a handler compiles but reads the wrong objects.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(2)]
        void CurveRulerPosChanged(
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pRuler, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCurve);
    
        /// <summary>
        /// Receives the changed curve as one input IDispatch object.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(3)]
        void CurveChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCurve);
    
        /// <summary>
        /// Receives only the ruler object, unlike CurveRulerPosChanged, which also gets a curve.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(4)]
        void RulerPosChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pRuler);
    
        /// <summary>
        /// oldMin and oldMax arrive as VARIANTs boxed into object. Their managed type depends on
        /// what the COM side puts in them, so handlers should convert them rather than cast to a
        /// fixed type.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(5)]
        void XScActualRangeChanged(
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);
    
        /// <summary>
        /// Receives the X scale object alone, with DispId 6.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(6)]
        void XScaleChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale);
    
        /// <summary>
        /// Same single IDispatch argument as XScaleChanged, told apart only by DispId 7.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(7)]
        void XScalePosChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale);
    
        /// <summary>
        /// Same parameter list as XScActualRangeChanged, for a Y scale, with DispId 8.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(8)]
        void YScActualRangeChanged(
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);
    
        /// <summary>
        /// Receives the Y scale object alone, with DispId 9.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(9)]
        void YScaleChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale);
    
        /// <summary>
        /// Same single argument as YScaleChanged, told apart by DispId 10.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(10)]
        void YScalePosChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale);
    
        /// <summary>
        /// hDC is an OLE_HANDLE carried as int, followed by a left, top, width and height
        /// rectangle. PostDrawCurves has the same parameter list, so one C# method can be converted
        /// to both delegate types.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(11)]
        void PreDrawCurves(
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_HANDLE")] int hDC, 
                        int left, 
                        int top, 
                        int width, 
                        int height);
    
        /// <summary>
        /// Same parameters as PreDrawCurves; only DispId 12 separates the two calls.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(12)]
        void PostDrawCurves(
                        [System.Runtime.InteropServices.ComAliasName("stdole.OLE_HANDLE")] int hDC, 
                        int left, 
                        int top, 
                        int width, 
                        int height);
    
        /// <summary>
        /// Four VARIANT values follow the curve, in the order old X, old Y, actual X, actual Y. All
        /// four are of type object, so their order can only be kept by position. movePoint is a
        /// plain int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(13)]
        void CurveMoved(
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCurve, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldX, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldY, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object actualX, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object actualY, 
                        int movePoint);
    
        /// <summary>
        /// The Changing events share the parameter list of their Changed counterparts. Their
        /// DispIds do not follow the X-before-Y order of the Changed events: Y takes 14 and X takes
        /// 15, while XScActualRangeChanged uses 5 and YScActualRangeChanged uses 8. Each must stay
        /// exactly as written.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(14)]
        void YScActualRangeChanging(
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);
    
        /// <summary>
        /// DispId 15, one above YScActualRangeChanging, even though the matching Changed event for
        /// X has the lower number of the two.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(15)]
        void XScActualRangeChanging(
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);
    
        /// <summary>
        /// DispId 16 is the highest of the control's own event numbers; the argument is the
        /// crosshair object as IDispatch.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispId(16)]
        void CrosshairPosChanged([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCrosshair);
    }


    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_ClickEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_ClickEventHandler();

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_CrosshairPosChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_CrosshairPosChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCrosshair);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_CurveAuxChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_CurveAuxChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object Curve);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_CurveChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_CurveChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCurve);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_CurveMovedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_CurveMovedEventHandler(
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCurve, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldX, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldY, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object actualX, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object actualY, 
                    int movePoint);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_CurveRulerPosChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_CurveRulerPosChangedEventHandler(
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pRuler, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pCurve);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_DblClickEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_DblClickEventHandler();

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_KeyDownEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_KeyDownEventHandler(
                    ref short KeyCode, 
                    short Shift);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_KeyPressEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_KeyPressEventHandler(ref short KeyAscii);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_KeyUpEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_KeyUpEventHandler(
                    ref short KeyCode, 
                    short Shift);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_MouseDownEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_MouseDownEventHandler(
                    short Button, 
                    short Shift, 
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, 
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_MouseMoveEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_MouseMoveEventHandler(
                    short Button, 
                    short Shift, 
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, 
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_MouseUpEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_MouseUpEventHandler(
                    short Button, 
                    short Shift, 
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, 
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_PostDrawCurvesEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_PostDrawCurvesEventHandler(
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_HANDLE")] int hDC, 
                    int left, 
                    int top, 
                    int width, 
                    int height);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_PreDrawCurvesEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_PreDrawCurvesEventHandler(
                    [System.Runtime.InteropServices.ComAliasName("stdole.OLE_HANDLE")] int hDC, 
                    int left, 
                    int top, 
                    int width, 
                    int height);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_RulerPosChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_RulerPosChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pRuler);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_XScActualRangeChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_XScActualRangeChangedEventHandler(
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_XScActualRangeChangingEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_XScActualRangeChangingEventHandler(
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_XScaleChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_XScaleChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_XScalePosChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_XScalePosChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pXScale);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_YScActualRangeChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_YScActualRangeChangedEventHandler(
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_YScActualRangeChangingEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_YScActualRangeChangingEventHandler(
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMin, 
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] [System.Runtime.InteropServices.In] object oldMax);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_YScaleChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_YScaleChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale);

    /// <summary>
    /// Delegate _DDtmTrendViewer31Events_YScalePosChangedEventHandler 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DDtmTrendViewer31Events_YScalePosChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] [System.Runtime.InteropServices.In] object pYScale);

    /// <summary>
    /// Enum enumCurveButtons 
    /// </summary>
    public enum enumCurveButtons
    {
        /// <summary>
        /// An enum field that is never set holds 0, which is cbNone, so the default means no
        /// button.
        /// </summary>
        cbNone = 0,
        cbTop = 1,
        cbScale = 2,
    }

    /// <summary>
    /// Enum enumCurveTypes 
    /// </summary>
    public enum enumCurveTypes
    {
        /// <summary>
        /// Uses the same five values in the same order as enumInterpolStyles, but the two are
        /// separate types, so converting one to the other needs a cast through int.
        /// </summary>
        tcLinear = 0,

        tcStepsRight = 1,

        tcStepsMiddle = 2,

        tcStepsLeft = 3,

        /// <summary>
        /// tcBinary closes the range at 4; any int cast to this type above 4 has no name.
        /// </summary>
        tcBinary = 4,
    }

    /// <summary>
    /// Enum enumCurves 
    /// </summary>
    public enum enumCurves
    {
        /// <summary>
        /// The curve numbers start at zero: cnCurve1 is 0 and cnCurve10 is 9.
        /// </summary>
        cnCurve1 = 0,

        cnCurve2 = 1,

        cnCurve3 = 2,

        cnCurve4 = 3,

        cnCurve5 = 4,

        cnCurve6 = 5,

        cnCurve7 = 6,

        cnCurve8 = 7,

        cnCurve9 = 8,

        cnCurve10 = 9,

        /// <summary>
        /// cnCurveMax jumps from 9 to 511. Values 10 through 510 are still valid for the type when
        /// cast from int, but they have no names, so Enum.IsDefined returns false and ToString
        /// gives the number.
        /// </summary>
        cnCurveMax = 511,
    }

    /// <summary>
    /// Enum enumFillStyle 
    /// </summary>
    public enum enumFillStyle
    {
        /// <summary>
        /// Seven fill values from 0 to 6; the default, 0, is fsSolid.
        /// </summary>
        fsSolid = 0,

        fsHorizontal = 1,

        fsVertical = 2,

        fsFDiagonal = 3,

        fsBDiagonal = 4,

        fsCross = 5,

        fsDiagCross = 6,
    }

    /// <summary>
    /// Enum enumInterpolStyles 
    /// </summary>
    public enum enumInterpolStyles
    {
        /// <summary>
        /// Matches enumCurveTypes value for value. At 2 this enum names isCenteredSteps where
        /// enumCurveTypes names tcStepsMiddle.
        /// </summary>
        isLinear = 0,

        isStepsRight = 1,

        isCenteredSteps = 2,

        isStepsLeft = 3,

        isBinary = 4,
    }

    /// <summary>
    /// Enum enumLineStyle 
    /// </summary>
    public enum enumLineStyle
    {
        /// <summary>
        /// Six values from 0 to 5; lsNull is the last, 5, and the default, 0, is lsSolid.
        /// </summary>
        lsSolid = 0,

        lsDash = 1,

        lsDot = 2,

        lsDashDot = 3,

        lsDashDotDot = 4,

        lsNull = 5,
    }

    /// <summary>
    /// Enum enumMargins 
    /// </summary>
    public enum enumMargins
    {
        /// <summary>
        /// Runs 0 to 3 as left, top, right, bottom. These values fit the short margin argument of
        /// get_MarginFactor and set_MarginFactor after a cast.
        /// </summary>
        rmLeft = 0,

        rmTop = 1,

        rmRight = 2,

        rmBottom = 3,
    }

    /// <summary>
    /// Enum enumPrintLegendStyles 
    /// </summary>
    public enum enumPrintLegendStyles
    {
        /// <summary>
        /// plNoLegend is -1, so default(enumPrintLegendStyles) is 0, which is plLeft and not
        /// plNoLegend. Code that leaves this value unset gets a left legend.
        /// </summary>
        plNoLegend = -1,

        plLeft = 0,

        plTop = 1,

        plRight = 2,

        plBottom = 3,
    }

    /// <summary>
    /// Enum enumRulerStyle 
    /// </summary>
    public enum enumRulerStyle
    {
        /// <summary>
        /// 0 is rsNoRuler, so an unset value means no ruler.
        /// </summary>
        rsNoRuler = 0,

        rsVerticalRuler = 1,

        rsHorizontalRuler = 2,
    }

    /// <summary>
    /// Enum enumScaleGroup 
    /// </summary>
    public enum enumScaleGroup
    {
        /// <summary>
        /// Values 0 to 3, cast to short, fit the group argument of TVPositionClass.SetPosition.
        /// </summary>
        sgTop = 0,

        sgBottom = 1,

        sgLeft = 2,

        sgRight = 3,
    }

    /// <summary>
    /// Enum enumScaleTypes 
    /// </summary>
    public enum enumScaleTypes
    {
        /// <summary>
        /// Four scale types from 0 to 3; the default, 0, is stDecimal.
        /// </summary>
        stDecimal = 0,

        stTime = 1,

        stDegree = 2,

        stLogarithmic = 3,
    }

    /// <summary>
    /// Enum enumStripChartsStyle 
    /// </summary>
    public enum enumStripChartsStyle
    {
        /// <summary>
        /// scBothSides equals scLeftSide | scRigthSide (1 | 2 = 3). The enum has no Flags
        /// attribute, but 3 is named, so ToString of that value gives scBothSides.
        /// </summary>
        scNoStripCharts = 0,

        scLeftSide = 1,

        scRigthSide = 2,

        scBothSides = 3,
    }

    /// <summary>
    /// Enum enumSymbols 
    /// </summary>
    public enum enumSymbols
    {
        /// <summary>
        /// Twelve values from 0 to 11. They share the tc prefix with enumCurveTypes and
        /// enumTrendCursor, so names such as tcCross must be qualified with their enum type.
        /// </summary>
        tcTriangle = 0,

        tcQuad = 1,

        tcRhomb = 2,

        tcOct = 3,

        tcCross = 4,

        tcX = 5,

        tcDCross = 6,

        tcQuadCross = 7,

        tcQuadX = 8,

        tcRhombCross = 9,

        tcOctCross = 10,

        tcOctX = 11,
    }

    /// <summary>
    /// Enum enumTextAlign 
    /// </summary>
    public enum enumTextAlign
    {
        /// <summary>
        /// taCenter is 0, so an unset alignment centers rather than aligning left.
        /// </summary>
        taCenter = 0,

        taLeft = 1,

        taRight = 2,
    }

    /// <summary>
    /// Enum enumTrendCursor 
    /// </summary>
    public enum enumTrendCursor
    {
        /// <summary>
        /// Nine values from 0 to 8 that fit, cast to short, the CursorIndex argument of
        /// SetTrendCursor. tcStandard is the default, 0.
        /// </summary>
        tcStandard = 0,

        tcTVRuler = 1,

        tcTHRuler = 2,

        tcScLButton = 3,

        tcScRButton = 4,

        tcScMButton = 5,

        tcTLButton = 6,

        tcTRButton = 7,

        tcTMButton = 8,
    }

    /// <summary>
    /// Enum enumTrendZoom 
    /// </summary>
    public enum enumTrendZoom
    {
        /// <summary>
        /// tzNoZoom is 0, so an unset value means no zoom.
        /// </summary>
        tzNoZoom = 0,

        tzZoom = 1,

        tzLassoZoom = 2,
    }

    /// <summary>
    /// Enum enumXScalePosColumn 
    /// </summary>
    public enum enumXScalePosColumn
    {
        /// <summary>
        /// Only two columns, 0 and 1, against ten in enumYScalePosColumn.
        /// </summary>
        scXColumn1 = 0,

        scXColumn2 = 1,
    }

    /// <summary>
    /// Enum enumXScalePosRows 
    /// </summary>
    public enum enumXScalePosRows
    {
        /// <summary>
        /// Two rows, 0 and 1, for the col and row shorts of TVPositionClass.SetPosition after a
        /// cast.
        /// </summary>
        srXRow1 = 0,

        srXRow2 = 1,
    }

    /// <summary>
    /// Enum enumXScales 
    /// </summary>
    public enum enumXScales
    {
        /// <summary>
        /// Zero-based: dsXScale1 is 0. Cast to short, it fits the index argument of get_XScale and
        /// set_XScale.
        /// </summary>
        dsXScale1 = 0,

        dsXScale2 = 1,
    }

    /// <summary>
    /// Enum enumYScalePosColumn 
    /// </summary>
    public enum enumYScalePosColumn
    {
        /// <summary>
        /// Ten columns from 0 to 9; scYColumn1 is 0.
        /// </summary>
        scYColumn1 = 0,

        scYColumn2 = 1,

        scYColumn3 = 2,

        scYColumn4 = 3,

        scYColumn5 = 4,

        scYColumn6 = 5,

        scYColumn7 = 6,

        scYColumn8 = 7,

        scYColumn9 = 8,

        scYColumn10 = 9,
    }

    /// <summary>
    /// Enum enumYScalePosRows 
    /// </summary>
    public enum enumYScalePosRows
    {
        /// <summary>
        /// Ten rows from 0 to 9, matching the column enum one for one.
        /// </summary>
        srYRow1 = 0,

        srYRow2 = 1,

        srYRow3 = 2,

        srYRow4 = 3,

        srYRow5 = 4,

        srYRow6 = 5,

        srYRow7 = 6,

        srYRow8 = 7,

        srYRow9 = 8,

        srYRow10 = 9,
    }

    /// <summary>
    /// Enum enumYScales 
    /// </summary>
    public enum enumYScales
    {
        /// <summary>
        /// Zero-based like enumXScales: dsYScale10 is 9, which fits the short index of get_YScale
        /// and set_YScale after a cast.
        /// </summary>
        dsYScale1 = 0,

        dsYScale2 = 1,

        dsYScale3 = 2,

        dsYScale4 = 3,

        dsYScale5 = 4,

        dsYScale6 = 5,

        dsYScale7 = 6,

        dsYScale8 = 7,

        dsYScale9 = 8,

        dsYScale10 = 9,
    }
}
#pragma warning restore CS1591
