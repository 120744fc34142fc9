/*
 * Declares managed wrappers through which .NET code calls the objects of a COM control and the
 * control's own dispatch interface. Each class carries ComImport and a CLSID in GuidAttribute, so
 * constructing one with new asks COM to create that object. Each extern method has no managed
 * body: InternalCall hands the call to the runtime's COM interop layer, which reaches the COM
 * member named by its DispId. COM objects travel between members as object marshaled as IDispatch,
 * so one returned by get_XScale or get_YScale can be passed back as the object argument of another
 * member. Values the COM side hands out arrive through ref object arguments marshaled as VARIANT.
 */
namespace TalneFen
{
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    [System.Runtime.InteropServices.GuidAttribute("2C936531-4D67-4377-90C1-6F647D5B5F9D")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    public partial class TVCrosshairClass : ITVCrosshair, TVCrosshair
    {
        /// <summary>
        /// DispId 3 is the number the COM call is dispatched by, so changing it calls a different
        /// COM member even though the C# name stays the same. The scale argument is marshaled as
        /// IDispatch, so the COM side receives an IDispatch pointer to whatever object is passed.
        /// The double result comes straight back as the return value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual extern double GetScValue([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object scale);
        
        /// <summary>
        /// TypeLibFuncAttribute 64 is TypeLibFuncFlags.FHidden, which marks the member as hidden in
        /// the type library. It changes how object browsers list it, not whether managed code can
        /// call it.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.TypeLibFuncAttribute((short)64)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual extern double GetCurveValue([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object Curve);
        
        /// <summary>
        /// Takes the same IDispatch curve argument as GetCurveValue but returns an int instead of a
        /// double.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        public virtual extern int GetCurvePos([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object Curve);
        
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        public virtual extern bool GetPosition([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pX, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pY);
        
        /// <summary>
        /// pos is passed by reference, so after the call the caller's variable holds whatever value
        /// the COM side leaves in it. The result is an IDispatch object, handed back as object.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)]
        public virtual extern object GetCurveData(ref int pos);
    }
    
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    [System.Runtime.InteropServices.GuidAttribute("37DFA78F-9414-414B-B7DA-C079075F85B0")]
    public partial class TVCurveClass : ITVCurve, TVCurve
    {
        /// <summary>
        /// Takes no arguments and returns nothing, so its only effect is on the COM object behind
        /// this wrapper.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        public virtual extern void Capture();
        
        /// <summary>
        /// SpecialName and the DispId 17 it shares with set_AuxVisible make this the read half of
        /// one indexed COM property. C# code calls it as a plain method, passing the short index
        /// each time. The value is an int, not a bool.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(17)]
        public virtual extern int get_AuxVisible(short index);
        
        /// <summary>
        /// Writes through the same DispId 17 that get_AuxVisible reads, for the same short index.
        /// p1 carries the new int value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(17)]
        public virtual extern void set_AuxVisible(short index, int p1);
        
        /// <summary>
        /// The read half of the DispId 27 property. Unlike AuxVisible it is indexed by an int
        /// rather than a short, and it returns an IDispatch object rather than a number.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(27)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)]
        public virtual extern object get_StateStyle(int idx);
        
        /// <summary>
        /// Writes an IDispatch object at idx through DispId 27. A later get_StateStyle with the
        /// same idx reads through the same member.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(27)]
        public virtual extern void set_StateStyle(int idx, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object p1);
    }
    
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.GuidAttribute("BAA541D6-26DF-4327-96AB-19019A0F9201")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    public partial class TVDataClass : ITVData, TVData
    {
        /// <summary>
        /// xValues is a VARIANT passed by reference, so it can carry an array as well as a single
        /// value. dataCount is passed separately and is not derived from what xValues holds, so the
        /// two must agree.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual extern int AddXData([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object xValues, int dataCount);
        
        /// <summary>
        /// The status values travel in their own VARIANT next to yValues. bAddStatus is declared
        /// int, whereas GetYDisplayData takes a real bool for bGetErrors, so a C# bool cannot be
        /// passed here without converting it to an int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        public virtual extern int AddYData([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object yValues, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object status, int bAddStatus, int dataCount);
        
        /// <summary>
        /// Takes no arguments; the int-returning Get methods below are the only way to see its
        /// effect on the stored values.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual extern void DeleteData();
        
        /// <summary>
        /// The X and Y find methods come in First and Next pairs with the same value and tolerance
        /// arguments. Only the Next variants add an int start argument.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual extern int FindFirstXValue(double xValue, double tolerance);
        
        /// <summary>
        /// The Y counterpart of FindFirstXValue, with the same double value and tolerance argument
        /// pair.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        public virtual extern int FindFirstYValue(double yValue, double tolerance);
        
        /// <summary>
        /// Differs from FindFirstXValue only by the leading int start argument.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        public virtual extern int FindNextXValue(int start, double xValue, double tolerance);
        
        /// <summary>
        /// Differs from FindFirstYValue only by the leading int start argument.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        public virtual extern int FindNextYValue(int start, double yValue, double tolerance);
        
        /// <summary>
        /// All four range bounds come back through VARIANTs passed by reference, in the order of
        /// the parameter list: X minimum, X maximum, Y minimum, Y maximum. Passing the variables in
        /// a different order silently swaps the bounds, because every parameter has the same type.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        public virtual extern int GetDataRange([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pXMin, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pXMax, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pYMin, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pYMax);
        
        /// <summary>
        /// The X count is read on its own. GetYDataCount is a separate call with its own DispId 10.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        public virtual extern int GetXDataCount();
        
        /// <summary>
        /// The Y count is read independently of GetXDataCount.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(10)]
        public virtual extern int GetYDataCount();
        
        /// <summary>
        /// start and dataCount select the span of values to read. The values arrive in the pXValues
        /// VARIANT, which the caller reads after the call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(11)]
        public virtual extern int GetXData(int start, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pXValues, int dataCount);
        
        /// <summary>
        /// Shaped like GetXData, plus a status VARIANT and an int bGetStatus flag. These two follow
        /// the same pattern as the status and bAddStatus arguments of AddYData.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        public virtual extern int GetYData(int start, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pYValues, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pStatus, int bGetStatus, int dataCount);
        
        /// <summary>
        /// fileHandle is an OLE_HANDLE carried as a 32-bit int, so a handle held as IntPtr must be
        /// converted to int before the call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        public virtual extern int LoadXData([System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")] int fileHandle);
        
        /// <summary>
        /// The Y counterpart of LoadXData, taking the same OLE_HANDLE passed as int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        public virtual extern int LoadYData([System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")] int fileHandle);
        
        /// <summary>
        /// Same arguments as AddXData plus a leading int start, which selects where the replacement
        /// begins.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(15)]
        public virtual extern int ReplaceXData(int start, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object xValues, int dataCount);
        
        /// <summary>
        /// Mirrors AddYData's argument list, including the int bAddStatus flag, with a leading int
        /// start.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(16)]
        public virtual extern int ReplaceYData(int start, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object yValues, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object status, int bAddStatus, int dataCount);
        
        /// <summary>
        /// Takes an OLE_HANDLE as int, like LoadXData, and returns an int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(17)]
        public virtual extern int SaveXData([System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")] int fileHandle);
        
        /// <summary>
        /// The Y counterpart of SaveXData.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(18)]
        public virtual extern int SaveYData([System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")] int fileHandle);
        
        /// <summary>
        /// The errors come back in pErrors alongside pYValues. Here the flag bGetErrors is a bool,
        /// unlike the int flags of GetYData and AddYData.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(19)]
        public virtual extern int GetYDisplayData(int start, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pYValues, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pErrors, bool bGetErrors, int dataCount);
        
        /// <summary>
        /// Same argument shape as GetXData; it reads through its own DispId 20.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(20)]
        public virtual extern int GetXDisplayData(int start, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pXValues, int dataCount);
    }
    
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    [System.Runtime.InteropServices.GuidAttribute("CFF9F177-EECF-4C5A-933E-B83E68C086B0")]
    public partial class TVPositionClass : ITVPosition, TVPosition
    {
        /// <summary>
        /// All four results come back through VARIANTs passed by reference, in the order group,
        /// col, row, size. The setter below takes the same four as plain shorts and a double.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual extern void GetPosition([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object group, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object col, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object row, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object size);
        
        /// <summary>
        /// group, col and row are shorts, so values of the enumScaleGroup and the scale position
        /// column and row enums declared with the events must be cast to short before being passed
        /// here.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        public virtual extern void SetPosition(short group, short col, short row, double size);
    }
    
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    [System.Runtime.InteropServices.GuidAttribute("CC4C8834-541B-42C5-976A-A2CDE23BAE10")]
    public partial class TVRulerClass : ITVRuler, TVRuler
    {
        /// <summary>
        /// Same two VARIANT out arguments as TVCrosshairClass.GetPosition, but the result here is
        /// an int rather than a bool.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        public virtual extern int GetPosition([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pX, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pY);
        
        /// <summary>
        /// Takes plain int coordinates in, the reverse of GetPosition, which returns them through
        /// VARIANTs.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        public virtual extern int SetPosition(int x, int y);
        
        /// <summary>
        /// Unlike TVCrosshairClass.GetScValue, this takes an extra short index after the IDispatch
        /// scale.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        public virtual extern double GetScValue([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object scale, short index);
        
        /// <summary>
        /// The write counterpart of GetScValue: same scale and index arguments, with the double
        /// value placed between them.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        public virtual extern void SetScValue([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object scale, double value, short index);
        
        /// <summary>
        /// Reads a double for the IDispatch curve at the given short index.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        public virtual extern double GetCurveValue([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object Curve, short index);
        
        /// <summary>
        /// The write counterpart of GetCurveValue, with value placed between curve and index as in
        /// SetScValue.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        public virtual extern void SetCurveValue([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object Curve, double value, short index);
    }
    
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.GuidAttribute("D6871E0A-78C9-444C-ACDF-104199BD5962")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    public partial class TVXScaleClass : ITVXScale, TVXScale
    {
        /// <summary>
        /// CalculatePoint and CalculateValue run in opposite directions by their signatures: this
        /// one takes a double and fills two coordinate VARIANTs, while CalculateValue takes two int
        /// coordinates and fills one value VARIANT.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(11)]
        public virtual extern int CalculatePoint(double value, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pX, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pY);
        
        /// <summary>
        /// x and y are passed by value as ints; the result arrives only in pValue, and the int
        /// return value is separate from it.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        public virtual extern int CalculateValue(int x, int y, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pValue);
        
        /// <summary>
        /// The returned BSTR is marshaled into a managed string. TypeLibFuncAttribute 64 marks the
        /// member hidden in the type library without stopping calls to it.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.TypeLibFuncAttribute((short)64)]
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        public virtual extern string FormatDataString(double value);
        
        /// <summary>
        /// Takes no arguments; it uses DispId 14, the same number as the Y scale's Capture.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        public virtual extern void Capture();
    }
    
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)2)]
    [System.Runtime.InteropServices.ClassInterfaceAttribute((short)0)]
    [System.Runtime.InteropServices.GuidAttribute("331D7794-05BA-4B41-A516-B226CB2686F3")]
    public partial class TVYScaleClass : ITVYScale, TVYScale
    {
        /// <summary>
        /// Uses DispIds 11 to 14 just as TVXScaleClass does. DISPIDs are scoped to their own
        /// dispatch interface, so the equal numbers do not collide.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(11)]
        public virtual extern int CalculatePoint(double value, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pX, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pY);
        
        /// <summary>
        /// Same shape as the X scale's CalculateValue: int coordinates in, with the value coming
        /// back through pValue.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        public virtual extern int CalculateValue(int x, int y, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object pValue);
        
        /// <summary>
        /// Same as the X scale's FormatDataString except that the parameter is named vValue.
        /// Callers that use named arguments must use that name here.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [System.Runtime.InteropServices.TypeLibFuncAttribute((short)64)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        public virtual extern string FormatDataString(double vValue);
        
        /// <summary>
        /// Same DispId 14 and signature as TVXScaleClass.Capture.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        public virtual extern void Capture();
    }
    
    /// <summary>
    /// TypeLibTypeAttribute 4112 is TypeLibTypeFlags.FDispatchable together with FHidden, and
    /// InterfaceType 2 is InterfaceIsIDispatch. Calls therefore go through IDispatch::Invoke by
    /// DispId, so the order of members here does not matter, only their DispIds.
    /// </summary>
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.GuidAttribute("DB86FF8D-ABC0-45DB-A609-0C7BD5E2C964")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute((short)4112)]
    [System.Runtime.InteropServices.InterfaceTypeAttribute((short)2)]
    public interface _DRenlabexTrendViewer31
    {
        /// <summary>
        /// Marked hidden by TypeLibFuncAttribute 64. It takes an int count and returns nothing.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.TypeLibFuncAttribute((short)64)]
        [System.Runtime.InteropServices.DispIdAttribute(37)]
        void CreateTestData(int count);
        
        /// <summary>
        /// The read half of the indexed DispId 43 property. It returns an IDispatch object that can
        /// be handed to members taking a scale object, such as GetScValue.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(43)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)]
        object get_XScale(short index);
        
        /// <summary>
        /// Writes an IDispatch object at the short index through the same DispId 43.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(43)]
        void set_XScale(short index, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object p1);
        
        /// <summary>
        /// Same shape as get_XScale but uses DispId 44.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(44)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)]
        object get_YScale(short index);
        
        /// <summary>
        /// Same shape as set_XScale but uses DispId 44.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(44)]
        void set_YScale(short index, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)] object p1);
        
        /// <summary>
        /// Indexed by a short margin. An enumMargins value passed here needs an explicit cast to
        /// short, for example (short)enumMargins.rmTop, which is 1.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(45)]
        double get_MarginFactor(short margin);
        
        /// <summary>
        /// Writes a double through the same DispId 45 and short index that get_MarginFactor reads.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.CompilerServices.SpecialName]
        [System.Runtime.InteropServices.DispIdAttribute(45)]
        void set_MarginFactor(short margin, double p1);
        
        /// <summary>
        /// Returns four values through VARIANTs passed by reference, whereas SetTrendWindow takes
        /// the same four as shorts. Values read here must be converted before they are passed back
        /// there.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(38)]
        void GetTrendWindow([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object left, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object top, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object width, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object height);
        
        /// <summary>
        /// hDC is an OLE_HANDLE passed as an int. LegendStyle is a short, so an
        /// enumPrintLegendStyles value must be cast, for example
        /// (short)enumPrintLegendStyles.plNoLegend, which gives -1. Rotated is an int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(39)]
        void PrintTrend([System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")] int hDC, int left, int top, int width, int height, int Rotated, short LegendStyle);
        
        /// <summary>
        /// Both the new handle and the returned handle are OLE_HANDLE values carried as int.
        /// CursorIndex is a short, so enumTrendCursor values need a cast.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(40)]
        [return: System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")]
        int SetTrendCursor(short CursorIndex, [System.Runtime.InteropServices.ComAliasNameAttribute("stdole.OLE_HANDLE")] int hNewCursor);
        
        /// <summary>
        /// All four arguments are shorts, so they are limited to -32768 through 32767, and wider
        /// int values must be narrowed before the call. The result is a bool.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(41)]
        bool SetTrendWindow(short left, short top, short width, short height);
        
        /// <summary>
        /// DispId -552 is the standard OLE DISPID_ABOUTBOX number.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [System.Runtime.InteropServices.DispIdAttribute(-552)]
        void AboutBox();
    }
}
