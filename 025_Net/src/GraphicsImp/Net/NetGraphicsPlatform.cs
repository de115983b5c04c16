/*
 * Connects the generic graphics platform to System.Drawing. Feature registration drops the
 * Unsupported value, and image-info queries, crop queries and image conversion are passed straight
 * to NetDrawingHelper.
 */
using System.Drawing.Drawing2D;
using SpreadsheetGear;
using SpreadsheetGear.Drawing;
using SpreadsheetGear.Shapes;

namespace GraphicsImp.Net
{
	internal class NetGraphicsPlatform : GraphicsPlatform
	{
		internal override void RegisterFeature(PlatformFeature feature)
		{
			// Unsupported is never passed to the base registry, so only real features are
			// recorded.
			if (feature != PlatformFeature.Unsupported)
			{
				base.RegisterFeature(feature);
			}
		}

		internal override bool TryGetImageInfo(byte[] data, out double width, out double height, out double dpiX, out double dpiY, out double offsetX, out double offsetY)
		{
			return NetDrawingHelper.TryGetImageInfo(data, out width, out height, out dpiX, out dpiY, out offsetX, out offsetY);
		}

		internal override void GetCrop(global::SpreadsheetGear.Shapes.IPictureFormat picture, out double left, out double top, out double right, out double bottom)
		{
			NetDrawingHelper.GetCrop(picture, out left, out top, out right, out bottom);
		}

		internal override byte[] ConvertImage(byte[] data)
		{
			return NetDrawingHelper.ConvertImage(data);
		}
	}
}
