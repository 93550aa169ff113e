// Stand-in for the diagramming library's Diagram, which can't be had here. It reads the plainest
// diagram XML, <Diagram> holding <Node Id="a" Bounds="x,y,width,height" Text="..."/> and
// <Link Origin="a" Destination="b"/> elements, and draws what it read.
namespace MindFusion.Diagramming
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Globalization;
	using System.Xml.Linq;

	public class Diagram
	{
		const int Margin = 10;

		Dictionary<string, RectangleF> bounds = new Dictionary<string, RectangleF>();
		Dictionary<string, string> texts = new Dictionary<string, string>();
		List<string[]> links = new List<string[]>();

		public void LoadFromString(string xml)
		{
			XElement root = XElement.Parse(xml);
			bounds.Clear();
			texts.Clear();
			links.Clear();
			foreach (XElement node in root.Elements("Node"))
			{
				string id = (string)node.Attribute("Id");
				string[] b = ((string)node.Attribute("Bounds")).Split(',');
				bounds[id] = new RectangleF(
					float.Parse(b[0], CultureInfo.InvariantCulture),
					float.Parse(b[1], CultureInfo.InvariantCulture),
					float.Parse(b[2], CultureInfo.InvariantCulture),
					float.Parse(b[3], CultureInfo.InvariantCulture));
				texts[id] = (string)node.Attribute("Text") ?? "";
			}
			foreach (XElement link in root.Elements("Link"))
				links.Add(new string[] {
					(string)link.Attribute("Origin"), (string)link.Attribute("Destination") });
		}

		public Image CreateImage()
		{
			RectangleF all = RectangleF.Empty;
			foreach (RectangleF r in bounds.Values)
				all = all.IsEmpty ? r : RectangleF.Union(all, r);

			Bitmap image = new Bitmap(
				(int)Math.Ceiling(all.Width) + 2 * Margin,
				(int)Math.Ceiling(all.Height) + 2 * Margin);
			using (Graphics g = Graphics.FromImage(image))
			using (Font font = new Font(FontFamily.GenericSansSerif, 8))
			using (StringFormat centred = new StringFormat())
			{
				centred.Alignment = StringAlignment.Center;
				centred.LineAlignment = StringAlignment.Center;
				g.Clear(Color.White);
				g.TranslateTransform(Margin - all.X, Margin - all.Y);
				foreach (string[] link in links)
				{
					RectangleF from = bounds[link[0]], to = bounds[link[1]];
					g.DrawLine(Pens.Black,
						from.X + from.Width / 2, from.Y + from.Height / 2,
						to.X + to.Width / 2, to.Y + to.Height / 2);
				}
				foreach (KeyValuePair<string, RectangleF> node in bounds)
				{
					RectangleF r = node.Value;
					g.FillRectangle(Brushes.LightSteelBlue, r);
					g.DrawRectangle(Pens.Black, r.X, r.Y, r.Width, r.Height);
					g.DrawString(texts[node.Key], font, Brushes.Black, r, centred);
				}
			}
			return image;
		}
	}
}
