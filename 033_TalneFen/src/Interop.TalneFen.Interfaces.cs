#pragma warning disable CS1591

namespace TalneFen
{
    // The dispatch interfaces of the trend viewer's objects (curve, data, scales, ruler,
    // position, range, line and fill style) and the coclass interfaces the code casts to,
    // with the members the project calls. The objects behind them come from the trend
    // viewer control (stubs/AxTalneFen).

    public interface ITVCrosshair
    {
    }

    public interface TVCrosshair : ITVCrosshair
    {
    }

    public interface ITVCurve
    {
        void Capture();

        TVData Data { get; }

        /// <summary>
        /// Enabled and Visible are int rather than bool, so a caller sets and tests them as
        /// numbers, not with true or false.
        /// </summary>
        int Enabled { get; set; }

        object FillStyle { get; }

        short FloodStyle { get; set; }

        double FloodYValue { get; set; }

        object LineStyle { get; }

        string Text { get; set; }

        short Type { get; set; }

        int Visible { get; set; }

        /// <summary>
        /// XScale and YScale are object in both directions, so the interface lets any object be
        /// assigned; nothing here restricts it to a scale.
        /// </summary>
        object XScale { get; set; }

        object YScale { get; set; }

        /// <summary>
        /// The auxiliary values form an indexed property, which C# cannot declare with a parameter,
        /// so it appears as a get_/set_ method pair taking the index; AuxVisible below follows the
        /// same pattern.
        /// </summary>
        double get_AuxValue(short index);

        void set_AuxValue(short index, double p1);

        int get_AuxVisible(short index);

        void set_AuxVisible(short index, int p1);
    }

    public interface TVCurve : ITVCurve
    {
    }

    public interface ITVData
    {
        /// <summary>
        /// The values travel boxed in an object passed by ref, so the callee can read the array
        /// from it and may also write back through it; dataCount gives how many entries to take.
        /// </summary>
        int AddXData(ref object xValues, int dataCount);

        int AddYData(ref object yValues, ref object status, int bAddStatus, int dataCount);

        void DeleteData();

        int FindFirstXValue(double xValue, double tolerance);

        int GetXDataCount();

        int GetYDataCount();

        /// <summary>
        /// Reading works the other way round: the caller passes start and count, and the values
        /// come back through the ref object, which the caller must unbox or cast to reach them.
        /// </summary>
        int GetXData(int start, ref object pXValues, int dataCount);

        int GetYData(int start, ref object pYValues, ref object pStatus, int bGetStatus, int dataCount);

        int ReplaceXData(int start, ref object xValues, int dataCount);

        int ReplaceYData(int start, ref object yValues, ref object status, int bAddStatus, int dataCount);

        int State { get; }

        double YGain { get; set; }

        double YOffset { get; set; }

        double xValue { get; set; }

        double yValue { get; set; }
    }

    public interface TVData : ITVData
    {
    }

    public interface ITVPosition
    {
        /// <summary>
        /// All four values are set in one call, while group, col, row and size below are read-only,
        /// so this method is the only way these declarations offer to change them.
        /// </summary>
        void SetPosition(short group, short col, short row, double size);

        short group { get; }

        short col { get; }

        short row { get; }

        double size { get; }
    }

    public interface TVPosition : ITVPosition
    {
    }

    public interface ITVRuler
    {
        /// <summary>
        /// Both coordinates come back through ref object arguments, so the caller must cast or
        /// unbox them before use.
        /// </summary>
        int GetPosition(ref object pX, ref object pY);

        double GetScValue(object scale, short index);

        int ViewType { get; }

        int Visible { get; set; }
    }

    public interface TVRuler : ITVRuler
    {
    }

    public interface ITVXScale
    {
        int Enabled { get; set; }

        int FollowMode { get; set; }

        int FollowModeButton { get; set; }

        uint ForeColor { get; set; }

        object Position { get; }

        object Range { get; }

        int Shared { get; set; }

        string Text { get; set; }

        short Type { get; set; }

        int Visible { get; set; }
    }

    public interface TVXScale : ITVXScale
    {
    }

    public partial interface ITVYScale
    {
        int Enabled { get; set; }

        uint ForeColor { get; set; }

        object Position { get; }

        object Range { get; }

        string Text { get; set; }

        short Type { get; set; }

        int Visible { get; set; }

        int index { get; }
    }

    public interface TVYScale : ITVYScale
    {
    }

    /// <summary>
    /// TVRange, TVLineStyle and TVFillStyle have no I-prefixed partner, so code that casts to them
    /// reaches these members directly.
    /// </summary>
    public interface TVRange
    {
        /// <summary>
        /// All six bounds are settable, and the interface sets no rule that a minimum stays below
        /// its maximum.
        /// </summary>
        double Min { get; set; }

        double Max { get; set; }

        double DataMin { get; set; }

        double DataMax { get; set; }

        double ActualMin { get; set; }

        double ActualMax { get; set; }
    }

    public interface TVLineStyle
    {
        uint Color { get; set; }

        short width { get; set; }
    }

    public interface TVFillStyle
    {
        uint Color { get; set; }
    }

    // The members of the interfaces above that the imported classes lack.

    public partial class TVCurveClass
    {
        /// <summary>
        /// An extern member carries no body in C#, so its implementation must come from outside the
        /// managed code; virtual lets a derived class override it.
        /// </summary>
        public virtual extern TVData Data { get; }
        public virtual extern int Enabled { get; set; }
        public virtual extern object FillStyle { get; }
        public virtual extern short FloodStyle { get; set; }
        public virtual extern double FloodYValue { get; set; }
        public virtual extern object LineStyle { get; }
        public virtual extern string Text { get; set; }
        public virtual extern short Type { get; set; }
        public virtual extern int Visible { get; set; }
        public virtual extern object XScale { get; set; }
        public virtual extern object YScale { get; set; }
        public virtual extern double get_AuxValue(short index);
        public virtual extern void set_AuxValue(short index, double p1);
    }

    public partial class TVDataClass
    {
        /// <summary>
        /// State has a getter only, as in ITVData, so code cannot set it through the class either.
        /// </summary>
        public virtual extern int State { get; }
        public virtual extern double YGain { get; set; }
        public virtual extern double YOffset { get; set; }
        public virtual extern double xValue { get; set; }
        public virtual extern double yValue { get; set; }
    }

    public partial class TVPositionClass
    {
        public virtual extern short group { get; }
        public virtual extern short col { get; }
        public virtual extern short row { get; }
        public virtual extern double size { get; }
    }

    public partial class TVRulerClass
    {
        public virtual extern int ViewType { get; }
        public virtual extern int Visible { get; set; }
    }

    public partial class TVXScaleClass
    {
        /// <summary>
        /// Shared, FollowMode and FollowModeButton appear on the X scale class alone; the Y scale
        /// class below has no such members.
        /// </summary>
        public virtual extern int Enabled { get; set; }
        public virtual extern int FollowMode { get; set; }
        public virtual extern int FollowModeButton { get; set; }
        public virtual extern uint ForeColor { get; set; }
        public virtual extern object Position { get; }
        public virtual extern object Range { get; }
        public virtual extern int Shared { get; set; }
        public virtual extern string Text { get; set; }
        public virtual extern short Type { get; set; }
        public virtual extern int Visible { get; set; }
    }

    public partial class TVYScaleClass
    {
        /// <summary>
        /// Only index and the Position and Range getters are read-only here; the other members can
        /// be set, as in ITVYScale.
        /// </summary>
        public virtual extern int Enabled { get; set; }
        public virtual extern uint ForeColor { get; set; }
        public virtual extern object Position { get; }
        public virtual extern object Range { get; }
        public virtual extern string Text { get; set; }
        public virtual extern short Type { get; set; }
        public virtual extern int Visible { get; set; }
        public virtual extern int index { get; }
    }
}
#pragma warning restore CS1591
