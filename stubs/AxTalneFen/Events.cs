// Stand-in for the trend viewer ActiveX (AxTalneFen, the wrapper of TalneFen's DtmTrendViewer31),
// written from the project's calls: the event argument classes and handlers of the events the
// project subscribes to. Each event carries the object that the interop's event passes first.

namespace AxTalneFen
{
    public delegate void _DDtmTrendViewer31Events_CurveAuxChangedEventHandler(object sender, _DDtmTrendViewer31Events_CurveAuxChangedEvent e);

    public class _DDtmTrendViewer31Events_CurveAuxChangedEvent
    {
        public object Curve;

        public _DDtmTrendViewer31Events_CurveAuxChangedEvent(object Curve)
        {
            this.Curve = Curve;
        }
    }

    public delegate void _DDtmTrendViewer31Events_CurveChangedEventHandler(object sender, _DDtmTrendViewer31Events_CurveChangedEvent e);

    public class _DDtmTrendViewer31Events_CurveChangedEvent
    {
        public object pCurve;

        public _DDtmTrendViewer31Events_CurveChangedEvent(object pCurve)
        {
            this.pCurve = pCurve;
        }
    }

    public delegate void _DDtmTrendViewer31Events_RulerPosChangedEventHandler(object sender, _DDtmTrendViewer31Events_RulerPosChangedEvent e);

    public class _DDtmTrendViewer31Events_RulerPosChangedEvent
    {
        public object pRuler;

        public _DDtmTrendViewer31Events_RulerPosChangedEvent(object pRuler)
        {
            this.pRuler = pRuler;
        }
    }

    public delegate void _DDtmTrendViewer31Events_YScActualRangeChangingEventHandler(object sender, _DDtmTrendViewer31Events_YScActualRangeChangingEvent e);

    public class _DDtmTrendViewer31Events_YScActualRangeChangingEvent
    {
        public object pYScale;

        public _DDtmTrendViewer31Events_YScActualRangeChangingEvent(object pYScale)
        {
            this.pYScale = pYScale;
        }
    }

    public delegate void _DDtmTrendViewer31Events_YScalePosChangedEventHandler(object sender, _DDtmTrendViewer31Events_YScalePosChangedEvent e);

    public class _DDtmTrendViewer31Events_YScalePosChangedEvent
    {
        public object pYScale;

        public _DDtmTrendViewer31Events_YScalePosChangedEvent(object pYScale)
        {
            this.pYScale = pYScale;
        }
    }
}
