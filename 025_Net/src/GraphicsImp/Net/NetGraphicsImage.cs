/*
 * Wraps a System.Drawing.Image as the platform-neutral GraphicsImage and disposes it on Release.
 * The factory methods ask the library's Drawing.Image helper for a picture or a printing graphic,
 * and return null when no image can be produced.
 */
namespace GraphicsImp.Net
{
	internal class NetGraphicsImage : GraphicsImage
	{
		private readonly global::System.Drawing.Image image;

		internal NetGraphicsImage(global::System.Drawing.Image image) : base()
		{
			this.image = image;
		}

		internal global::System.Drawing.Image Image
		{
			get
			{
				return this.image;
			}
		}

		internal override void Release()
		{
			this.Image.Dispose();
		}

		internal static GraphicsImage Create(global::SpreadsheetGear.Shapes.IPictureFormat picture)
		{
			global::System.Drawing.Image image;
			if ((image = global::SpreadsheetGear.Drawing.Image.GetImage(picture)) == null)
			{
				return null;
			}
			return new NetGraphicsImage(image);
		}

		internal static GraphicsImage Create(global::SpreadsheetGear.Printing.IGraphic graphic)
		{
			global::System.Drawing.Image image;
			if ((image = global::SpreadsheetGear.Drawing.Image.GetImage(graphic)) == null)
			{
				return null;
			}
			return new NetGraphicsImage(image);
		}
	}
}
