// Stand-in for the diagramming library's PDF exporter, which can't be had here: it writes a
// one-page PDF of the diagram's image with PDFsharp.
namespace MindFusion.Diagramming.Export
{
	using System.Drawing;
	using System.Drawing.Imaging;
	using System.IO;
	using PdfSharp.Drawing;
	using PdfSharp.Pdf;

	public class PdfExporter
	{
		public void Export(Diagram diagram, string fileName)
		{
			using (Image image = diagram.CreateImage())
			using (MemoryStream png = new MemoryStream())
			using (PdfDocument document = new PdfDocument())
			{
				image.Save(png, ImageFormat.Png);
				png.Position = 0;
				PdfPage page = document.AddPage();
				page.Width = XUnit.FromPoint(image.Width);
				page.Height = XUnit.FromPoint(image.Height);
				using (XImage picture = XImage.FromStream(png))
				using (XGraphics g = XGraphics.FromPdfPage(page))
					g.DrawImage(picture, 0, 0, image.Width, image.Height);
				document.Save(fileName);
			}
		}
	}
}
