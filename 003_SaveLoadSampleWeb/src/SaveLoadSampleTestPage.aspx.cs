namespace SaveLoadSample.Web
{
	using System;
	using System.Drawing;
	using MindFusion.Diagramming;
	using MindFusion.Diagramming.Export;
    using System.IO;

	/// <summary>
	/// An ASP.NET test page for the SaveLoadSample application.
	/// </summary>
	/// <remarks>
	/// The page loads the posted serialized diagram and encodes it
	/// in PDF and PNG.
	/// </remarks>
	public class SaveLoadSampleTestPage : System.Web.UI.Page
	{
		static readonly object exportLock = new object();

		protected void Page_Load(System.Object sender, System.EventArgs e)
		{
			if (IsPostBack)
			{
				string xml = Page.Request.Form["serializedDiagram"];
				// Only a non-empty posted diagram is loaded and exported; otherwise the postback
				// does nothing.
				if (!string.IsNullOrEmpty(xml))
				{
					Diagram diagram = new Diagram();
					diagram.LoadFromString(xml);
				
					// Both files go to the page folder; the lock keeps a concurrent post from
					// writing them at the same time.
					lock (exportLock)
					{
						// encode in PDF
						PdfExporter pdfExporter = new PdfExporter();
						pdfExporter.Export(diagram, Server.MapPath("Diagram.pdf"));

						// encode in PNG
						using (Image image = diagram.CreateImage())
							image.Save(Server.MapPath("Diagram.png"));
					}
				}
			}
		}

		public string LoadString()
		{
			// Returns an empty string when the file is absent, so callers always get a string,
			// never null.
			if (File.Exists(FileName))
			{
				StreamReader reader = new StreamReader(
					new FileStream(FileName, FileMode.Open));
				try
				{
					string xml = reader.ReadToEnd();
					reader.Close();

					// Encoding lets the raw XML show as text on the page instead of being parsed
					// as markup.
					return Server.HtmlEncode(xml);
				}
				finally
				{
					if (reader != null)
						reader.Dispose();
				}
			}
			else
				return "";
		}

		private string FileName
		{
			get
			{
				return Server.MapPath(".") + "/test.xml";
			}
		}
	}
}
