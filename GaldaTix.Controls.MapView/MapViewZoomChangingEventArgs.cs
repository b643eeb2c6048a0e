/*
 * Cancelable event data for a pending zoom, carrying the old and new ScaleFactor and the zoom
 * kind; a handler sets Cancel to veto the change.
 */
using System.Windows;
using System.Windows.Forms;
using PaintDotNet;
using System.ComponentModel;

namespace GaldaTix.Controls.MapView
{
    public class MapViewZoomChangingEventArgs
        : CancelEventArgs
    {
    	public ScaleFactor OldValue { get; private set; }
    	public ScaleFactor NewValue { get; private set; }
    	public MapViewZoomType ZoomType { get; private set; }

        public MapViewZoomChangingEventArgs(ScaleFactor oldValue, ScaleFactor newValue, MapViewZoomType zoomType)
        {
            OldValue = oldValue;
            NewValue = newValue;
            ZoomType = zoomType;
        }

        /// <summary>
        /// Passes cancel to CancelEventArgs so the event can start already cancelled; the other
        /// constructor starts with Cancel false.
        /// </summary>
        public MapViewZoomChangingEventArgs(ScaleFactor oldValue, ScaleFactor newValue,
            MapViewZoomType zoomType, bool cancel) : base(cancel)
        {
            OldValue = oldValue;
            NewValue = newValue;
            ZoomType = zoomType;
        }
    }
}
