// Stand-in for Paint.NET's PaintDotNet.LassoSelectTool, written from MapView's calls: a
// free-hand outline through every traced point (SelectionTool's default shape).
namespace PaintDotNet
{
	public class LassoSelectTool : SelectionTool
	{
		public LassoSelectTool(GaldaTix.Controls.MapView.MapView mapView) : base(mapView)
		{
		}
	}
}
